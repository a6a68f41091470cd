' Holds a list of value and display-value pairs and translates between them in either direction,
' returning the input unchanged when no pair matches. The list also carries combo and presentation
' settings that are only stored here.
Option Compare Text
Imports System.runtime.CompilerServices
Public Class SGValueItem
	Private _Value As Object
	Private _DisplayValue As Object
	Public Property Value() As Object
		Get
			Return _Value
		End Get
		Set(ByVal value As Object)
			_Value = Value
		End Set
	End Property
	Public Property DisplayValue() As Object
		Get
			Return _DisplayValue
		End Get
		Set(ByVal value As Object)
			_DisplayValue = Value
		End Set
	End Property

	Public Sub New(ByVal Value As Object, ByVal DisplayValue As Object)
        Me.Value = Value
        Me.DisplayValue = DisplayValue
    End Sub
End Class

Public Class SGValueItems
	Inherits List(Of SGValueItem)

	Public Enum ValueItemsType
		eDefault
		eYesNo
	End Enum

	Private _DefaultItem As Integer
	Private _MaxComboItems As Integer = 10
	Private _Presentation As ValueItemsType = ValueItemsType.eDefault
	Private _Translate As Boolean
	Private _Validate As Boolean
	Private _PreferredComboWidth As Integer

	Public Property DefaultItem() As Integer
		Get
			Return _DefaultItem
		End Get
		Set(ByVal Value As Integer)
			_DefaultItem = Value
		End Set
	End Property

	Public Property MaxComboItems() As Integer
		Get
			Return _MaxComboItems
		End Get
		Set(ByVal Value As Integer)
			_MaxComboItems = Value
		End Set
	End Property

	Public Property Presentation() As ValueItemsType
		Get
			Return _Presentation
		End Get
		Set(ByVal Value As ValueItemsType)
			_Presentation = Value
		End Set
	End Property

	Public Property Translate() As Boolean
		Get
			Return _Translate
		End Get
		Set(ByVal Value As Boolean)
			_Translate = Value
		End Set
	End Property

	Public Property Validate() As Boolean
		Get
			Return _Validate
		End Get
		Set(ByVal Value As Boolean)
			_Validate = Value
		End Set
	End Property

	Public Property PreferredComboWidth() As Integer
		Get
			Return _PreferredComboWidth
		End Get
		Set(ByVal Value As Integer)
			_PreferredComboWidth = Value
		End Set
	End Property

	''' <summary>
	''' Raised only by the Add and Clear defined here; inherited List members such as Remove or
	''' Insert change the items without raising it.
	''' </summary>
	Friend Event ItemsChanged As EventHandler
	Public Overloads Sub Add(ByVal Value As Object, ByVal DisplayValue As Object)
		MyBase.Add(New SGValueItem(Value, DisplayValue))
		RaiseEvent ItemsChanged(Me, EventArgs.Empty)
	End Sub
	Public Overloads Sub Clear()
		MyBase.Clear()
		RaiseEvent ItemsChanged(Me, EventArgs.Empty)
	End Sub

	''' <summary>
	''' Returns the display value of the first matching pair in list order. Strings match ignoring
	''' case; otherwise, if either side is a reference type, Object.Equals decides. For two value
	''' types a Boolean item matches any input with the same truth value, so 0 finds the False pair,
	''' while other types must agree in both type and value, so Integer 1 does not match Long 1.
	''' </summary>
	Public Function FindDisplayValue(ByVal Value As Object) As Object
		Dim VI As SGValueItem

		Try
			For Each VI In Me
				If IsReference(VI.Value) OrElse IsReference(Value) Then
					If TypeOf (VI.Value) Is String AndAlso TypeOf (Value) Is String Then
						If String.Compare(CStr(VI.Value), CStr(Value), True) = 0 Then
							Return VI.DisplayValue
						End If
					End If

					If Object.Equals(VI.Value, Value) Then
						Return VI.DisplayValue
					End If
				Else
					If TypeOf (VI.Value) Is Boolean Then
						If CBool(VI.Value) = CBool(Value) Then
							Return VI.DisplayValue
						End If
					End If
					If VI.Value.Equals(Value) Then
						Return VI.DisplayValue
					End If
				End If
			Next
			Return Value
		Catch
			Return Value
		End Try
	End Function
	''' <summary>
	''' Mirrors FindDisplayValue, matching on display values and returning the stored value.
	''' </summary>
	Public Function FindRealValue(ByVal DisplayValue As Object) As Object
		Dim VI As SGValueItem

		Try
			For Each VI In Me
				If IsReference(VI.DisplayValue) OrElse IsReference(DisplayValue) Then
					If TypeOf (VI.DisplayValue) Is String AndAlso TypeOf (DisplayValue) Is String Then
						If String.Compare(CStr(VI.DisplayValue), CStr(DisplayValue), True) = 0 Then
							Return VI.Value
						End If
					End If

					If Object.Equals(VI.DisplayValue, DisplayValue) Then
						Return VI.Value
					End If
				Else
					If TypeOf (VI.DisplayValue) Is Boolean Then
						If CBool(VI.DisplayValue) = CBool(DisplayValue) Then
							Return VI.Value
						End If
					End If
					If VI.DisplayValue.Equals(DisplayValue) Then
						Return VI.Value
					End If
				End If
			Next
			Return DisplayValue
		Catch
			Return DisplayValue
		End Try
	End Function
End Class
