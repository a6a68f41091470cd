' Keeps a case-insensitive registry of named grid styles and the style objects that inherit
' attribute values from one another. Each style stores only the attributes set on it in a
' dictionary. A getter checks that dictionary, then the style registered under its parent name,
' then a parent style object, and finally a system default. Styles are created through
' SGridStyles.Add, which hands each one the registry so parent names can be looked up later, or
' through Clone, which links the copy to its source by reference. Every attribute setter raises
' AttributeChanged with the key and the new value, and Option Compare Text makes the = and <>
' string tests case-insensitive like the dictionaries.
Option Compare Text
Imports System.ComponentModel
''' <summary>
''' Styles are keyed by name ignoring case, so "Header" and "HEADER" name the same entry.
''' </summary>
Public Class SGridStyles
    Inherits Dictionary(Of String, SGridStyle)
    Private Overloads Sub Add(ByVal Key As String, ByVal Item As SGridStyle)
        MyBase.Add(Key, Item)
    End Sub
    ''' <summary>
    ''' Creates a style bound to this registry with the given parent name and registers it; a key
    ''' already present makes Dictionary.Add throw ArgumentException, so nothing is replaced. The
    ''' parent name is not checked here, so the parent may be added after the child, but it must
    ''' exist before any inherited value is read.
    ''' </summary>
    Public Overloads Function Add(ByVal Key As String, Optional ByVal Parent As String = "") As SGridStyle
        Dim Style As SGridStyle

        Style = New SGridStyle(Me, Parent)
        Me.Add(Key, Style)
        Return Style
    End Function
    Public Sub New()
        MyBase.New(StringComparer.OrdinalIgnoreCase)
    End Sub
End Class

Public Class SGridStyle
    ''' <summary>
    ''' Holds only values set on this style itself; inherited values are never copied in, which is
    ''' why a non-zero count is enough for Changed to report True.
    ''' </summary>
    Private m_Attributes As Dictionary(Of String, Object)
    ''' <summary>
    ''' Name of the parent style in m_Container; Nothing and an empty string both mean none, since
    ''' VB string comparison treats them as equal.
    ''' </summary>
    Private m_Parent As String
    ''' <summary>
    ''' Source style for clones; reads fall through to it by reference, so later changes to the
    ''' source show through the clone.
    ''' </summary>
    Private m_ParentStyle As SGridStyle
    Private m_Container As SGridStyles
    ''' <summary>
    ''' Set for clones; it is the only thing that lets the Name setter take effect.
    ''' </summary>
    Private m_Separate As Boolean
    ''' <summary>
    ''' Set when Parent is assigned a different name and cleared only by Reset.
    ''' </summary>
    Private m_ParentChanged As Boolean
    Private m_IsEmpty As Boolean
    Friend Event AttributeChanged As EventHandler(Of StyleChangeEventArgs)
    ''' <summary>
    ''' Used only by Empty; m_Attributes and m_Container stay Nothing, and this is the only path
    ''' that makes IsEmpty True.
    ''' </summary>
    Private Sub New()
        MyBase.New()
        m_IsEmpty = True
    End Sub
    Friend Sub New(ByVal Container As SGridStyles, ByVal Parent As String, Optional ByVal Separate As Boolean = False)
        MyBase.New()
        m_Attributes = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        m_Container = Container
        m_Parent = Parent
        m_Separate = Separate
    End Sub
    ''' <summary>
    ''' Links to a parent style object instead of a name; m_Parent stays Nothing, so every getter
    ''' skips its named-parent branches until Parent is assigned.
    ''' </summary>
    Friend Sub New(ByVal Container As SGridStyles, ByVal Parent As SGridStyle, Optional ByVal Separate As Boolean = False)
        MyBase.New()
        m_Attributes = New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        m_Container = Container
        m_ParentStyle = Parent
        m_Separate = Separate
    End Sub
    Public Shared Function Empty() As SGridStyle
        Return New SGridStyle
    End Function
    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return m_IsEmpty
        End Get
    End Property
    ''' <summary>
    ''' Returns a separate, attribute-free style whose reads all fall through to this one, so values
    ''' set on the copy stay local while its unset values still track this style.
    ''' </summary>
    Friend Function Clone() As SGridStyle
        Return New SGridStyle(m_Container, Me, True)
    End Function
    ''' <summary>
    ''' True when this style has any local attribute or a renamed parent, or when any style up its
    ''' parent-object chain does; changes in a named parent are not counted.
    ''' </summary>
    Friend ReadOnly Property Changed() As Boolean
        Get
            If m_Attributes.Count > 0 OrElse m_ParentChanged OrElse (m_ParentStyle IsNot Nothing AndAlso m_ParentStyle.Changed) Then
                Return True
            End If

            Return False
        End Get
    End Property
    Friend Function hasAttribute(ByVal AttrName As String) As Boolean
        Return m_Attributes.ContainsKey(AttrName)
    End Function
    ''' <summary>
    ''' Copies only the other style's local attributes, overwriting matching keys and raising
    ''' AttributeChanged once per copied key; values the other style merely inherits are not copied.
    ''' </summary>
    Friend Sub AddStyle(ByVal Style As SGridStyle)
        Dim EV As StyleChangeEventArgs
        For Each KV As KeyValuePair(Of String, Object) In Style.m_Attributes
            m_Attributes(KV.Key) = KV.Value
            EV = New StyleChangeEventArgs(KV.Key, KV.Value)
            RaiseEvent AttributeChanged(Me, EV)
        Next
    End Sub
    ''' <summary>
    ''' Each event carries the value being removed and is raised while that value is still stored. A
    ''' handler that sets an attribute on this style here would change the dictionary during
    ''' enumeration and make the loop throw. Afterwards the style inherits everything again.
    ''' </summary>
    Public Sub Reset()
        Dim EV As StyleChangeEventArgs
        For Each KV As KeyValuePair(Of String, Object) In m_Attributes
            EV = New StyleChangeEventArgs(KV.Key, KV.Value)
            RaiseEvent AttributeChanged(Me, EV)
        Next
        m_ParentChanged = False
        m_Attributes.Clear()
    End Sub

#Region "Properties"
    Public Property Parent() As String
        Get
            ' A clone with no parent name of its own reports its source's parent name, climbing
            ' recursively.
            If m_Parent = "" AndAlso m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.Parent
            Else
                Return m_Parent
            End If
        End Get
        Set(ByVal value As String)
            ' Compared case-insensitively under Option Compare Text, so a change of case alone
            ' does not flag a change, though the new spelling is still stored.
            If value <> m_Parent Then
                m_ParentChanged = True
            End If
            m_Parent = value
            ' Assigning a parent drops every local attribute without raising AttributeChanged,
            ' even when the name is unchanged.
            m_Attributes.Clear()
        End Set
    End Property
    ''' <summary>
    ''' Resolution order shared by the color, Locked and Alignment getters: local attribute, then
    ''' the named parent only if it sets the attribute itself, then the parent style object, then
    ''' the named parent's own resolved value, then a fixed default. Example: B has Parent "A", A
    ''' sets nothing and has parent "Root" with BackColor Red; B finds no local value, A lacks the
    ''' key and B has no parent object, so B returns A.BackColor, which climbs to Red.
    ''' </summary>
    Public Property BackColor() As System.Drawing.Color
        Get
            Dim Color As System.Drawing.Color
            If m_Attributes.ContainsKey("BackColor") Then
                Dim C As Object = m_Attributes("BackColor")
                ' A stored Nothing returns Color.Empty instead of falling through to the parent.
                If C Is Nothing Then
                    Return Color
                Else
                    Return C
                End If
            ElseIf m_Parent <> "" AndAlso m_Container(m_Parent).hasAttribute("BackColor") Then
                Return m_Container(m_Parent).BackColor
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.BackColor
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).BackColor
            Else
                Return SystemColors.Window
            End If
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Dim EV As StyleChangeEventArgs

            m_Attributes("BackColor") = Value
            EV = New StyleChangeEventArgs("BackColor", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property
    Public Property ForeColor(Optional ByVal sInit As Boolean = False) As System.Drawing.Color
        Get
            Dim Color As System.Drawing.Color
            If m_Attributes.ContainsKey("ForeColor") Then
                Dim C As Object = m_Attributes("ForeColor")
                If C Is Nothing Then
                    Return Color
                Else
                    Return C
                End If
            ElseIf m_Parent <> "" AndAlso m_Container(m_Parent).hasAttribute("ForeColor") Then
                Return m_Container(m_Parent).ForeColor()
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.ForeColor()
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).ForeColor()
            Else
                Return SystemColors.WindowText
            End If
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Dim EV As StyleChangeEventArgs

            m_Attributes("ForeColor") = Value
            EV = New StyleChangeEventArgs("ForeColor", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property
    Public Property BorderColor() As System.Drawing.Color
        Get
            Dim Color As System.Drawing.Color
            If m_Attributes.ContainsKey("BorderColor") Then
                Dim C As Object = m_Attributes("BorderColor")
                If C Is Nothing Then
                    Return Color
                Else
                    Return C
                End If
            ElseIf m_Parent <> "" AndAlso m_Container(m_Parent).hasAttribute("BorderColor") Then
                Return m_Container(m_Parent).BorderColor
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.BorderColor
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).BorderColor
            Else
                Return SystemColors.ControlDarkDark
            End If
        End Get
        Set(ByVal Value As System.Drawing.Color)
            Dim EV As StyleChangeEventArgs

            m_Attributes("BorderColor") = Value
            EV = New StyleChangeEventArgs("BorderColor", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property
    ''' <summary>
    ''' Border settings are plain fields outside m_Attributes: they are not inherited, not copied by
    ''' Clone or AddStyle, not counted by Changed and raise no event.
    ''' </summary>
    Private _BorderAppearance As DataGridLineStyle
    Public Property BorderAppearance() As System.Windows.Forms.DataGridLineStyle
        Get
            Return _BorderAppearance
        End Get
        Set(value As System.Windows.Forms.DataGridLineStyle)
            _BorderAppearance = value
        End Set
    End Property

    Private _BorderType As DataGridViewAdvancedBorderStyle
    Public Property BorderType() As System.Windows.Forms.DataGridViewAdvancedBorderStyle
        Get
            Return _BorderType
        End Get
        Set(value As System.Windows.Forms.DataGridViewAdvancedBorderStyle)
            _BorderType = value
        End Set
    End Property

    Private _BorderSize As Integer
    Public Property BorderSize() As Integer
        Get
            Return _BorderSize
        End Get
        Set(value As Integer)
            _BorderSize = value
        End Set
    End Property

    ''' <summary>
    ''' DO NOT USE ANY MORE! This does not properly support inheritance. Whole
    ''' font information must be taken as a separate attributes
    ''' </summary>
    Public Property Font() As System.Drawing.Font
        Get
            If m_Attributes.ContainsKey("Font") Then
                ' A whole Font set locally wins over any font parts set on the same style.
                Return m_Attributes("Font")
            ElseIf m_Attributes.ContainsKey("Font_Name") OrElse m_Attributes.ContainsKey("Font_Size") OrElse m_Attributes.ContainsKey("Font_Bold") OrElse m_Attributes.ContainsKey("Font_Italic") OrElse m_Attributes.ContainsKey("Font_Strikethrough") Then
                ' Any font part set locally builds a new Font from all three parts, each resolved
                ' separately, so unset parts still come from the parent chain. Example: with only
                ' Font_Bold set to True and no parents, the result is the default font's name and
                ' size in bold. Each call through this branch creates a new Font object.
                Return New Drawing.Font(Font_Name, Font_Size, Font_Style)
            ElseIf m_Parent <> "" AndAlso (m_Container(m_Parent).hasAttribute("Font") OrElse m_Container(m_Parent).hasAttribute("Font_Name") OrElse m_Container(m_Parent).hasAttribute("Font_Size") OrElse m_Container(m_Parent).hasAttribute("Font_Bold") OrElse m_Container(m_Parent).hasAttribute("Font_Italic") OrElse m_Container(m_Parent).hasAttribute("Font_Strikethrough")) Then
                Return m_Container(m_Parent).Font
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.Font
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).Font
            Else
                Return SystemFonts.DefaultFont
            End If
        End Get
        <Obsolete("Selle asemel peab kasutama Font_atribuut properteid")> _
        Set(ByVal Value As System.Drawing.Font)
            Dim EV As StyleChangeEventArgs

            m_Attributes("Font") = Value
            EV = New StyleChangeEventArgs("Font", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property

    ''' <summary>
    ''' Resolves only the whole-Font attribute and ignores Font_ parts, so a style set up only
    ''' through parts returns an inherited or default font here.
    ''' </summary>
    Friend Property NormalFont() As System.Drawing.Font
        Get
            If m_Attributes.ContainsKey("Font") Then
                Return m_Attributes("Font")
            ElseIf m_Parent <> "" AndAlso m_Container(m_Parent).hasAttribute("Font") Then
                Return m_Container(m_Parent).NormalFont
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.NormalFont
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).NormalFont
            Else
                Return SystemFonts.DefaultFont
            End If
        End Get
        Set(ByVal Value As System.Drawing.Font)
            Dim EV As StyleChangeEventArgs

            m_Attributes("Font") = Value
            EV = New StyleChangeEventArgs("Font", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property

    Private ReadOnly Property Font_Style() As System.Drawing.FontStyle
        Get
            Dim FS As FontStyle
            ' Combines the three resolved flags; Underline is never included. Example: bold and
            ' strikethrough give Bold Or Strikeout, that is 1 Or 8 = 9.
            FS = (If(Font_Bold, FontStyle.Bold, 0) Or If(Font_Italic, FontStyle.Italic, 0) Or If(Font_Strikethrough, FontStyle.Strikeout, 0))

            Return FS
        End Get

    End Property

    ''' <summary>
    ''' A local part wins over the local whole Font, which wins over anything inherited; the other
    ''' Font_ getters follow the same order.
    ''' </summary>
    Public Property Font_Bold() As Boolean
        Get
            If m_Attributes.ContainsKey("Font_Bold") Then
                Return m_Attributes("Font_Bold")
            ElseIf m_Attributes.ContainsKey("Font") Then
                Return CType(m_Attributes("Font"), System.Drawing.Font).Bold
            ElseIf m_Parent <> "" AndAlso m_Container(m_Parent).hasAttribute("Font_Bold") Then
                Return m_Container(m_Parent).Font_Bold
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.Font_Bold
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).Font_Bold
            Else
                Return SystemFonts.DefaultFont.Bold
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim EV As StyleChangeEventArgs

            m_Attributes("Font_Bold") = Value
            EV = New StyleChangeEventArgs("Font_Bold", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property
    Public Property Font_Italic() As Boolean
        Get
            If m_Attributes.ContainsKey("Font_Italic") Then
                Return m_Attributes("Font_Italic")
            ElseIf m_Attributes.ContainsKey("Font") Then
                Return CType(m_Attributes("Font"), System.Drawing.Font).Italic
            ElseIf m_Parent <> "" AndAlso m_Container(m_Parent).hasAttribute("Font_Italic") Then
                Return m_Container(m_Parent).Font_Italic
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.Font_Italic
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).Font_Italic
            Else
                Return SystemFonts.DefaultFont.Italic
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim EV As StyleChangeEventArgs

            m_Attributes("Font_Italic") = Value
            EV = New StyleChangeEventArgs("Font_Italic", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property
    Public Property Font_Size() As Single
        Get
            If m_Attributes.ContainsKey("Font_Size") Then
                Return CSng(m_Attributes("Font_Size"))
            ElseIf m_Attributes.ContainsKey("Font") Then
                Return CType(m_Attributes("Font"), System.Drawing.Font).Size
            ElseIf m_Parent <> "" AndAlso m_Container(m_Parent).hasAttribute("Font_Size") Then
                Return m_Container(m_Parent).Font_Size
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.Font_Size
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).Font_Size
            Else
                Return SystemFonts.DefaultFont.Size
            End If
        End Get
        Set(ByVal Value As Single)
            Dim EV As StyleChangeEventArgs

            m_Attributes("Font_Size") = Value
            EV = New StyleChangeEventArgs("Font_Size", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property
    Public Property Font_Strikethrough() As Boolean
        Get
            If m_Attributes.ContainsKey("Font_Strikethrough") Then
                Return m_Attributes("Font_Strikethrough")
            ElseIf m_Attributes.ContainsKey("Font") Then
                Return CType(m_Attributes("Font"), System.Drawing.Font).Strikeout
            ElseIf m_Parent <> "" AndAlso m_Container(m_Parent).hasAttribute("Font_Strikethrough") Then
                Return m_Container(m_Parent).Font_Strikethrough
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.Font_Strikethrough
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).Font_Strikethrough
            Else
                Return SystemFonts.DefaultFont.Strikeout
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim EV As StyleChangeEventArgs

            m_Attributes("Font_Strikethrough") = Value
            EV = New StyleChangeEventArgs("Font_Strikethrough", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property
    Public Property Font_Name() As String
        Get
            If m_Attributes.ContainsKey("Font_Name") Then
                Return m_Attributes("Font_Name")
            ElseIf m_Attributes.ContainsKey("Font") Then
                Return CType(m_Attributes("Font"), System.Drawing.Font).Name
            ElseIf m_Parent <> "" AndAlso m_Container(m_Parent).hasAttribute("Font_Name") Then
                Return m_Container(m_Parent).Font_Name
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.Font_Name
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).Font_Name
            Else
                Return SystemFonts.DefaultFont.Name
            End If
        End Get
        Set(ByVal Value As String)
            Dim EV As StyleChangeEventArgs

            m_Attributes("Font_Name") = Value
            EV = New StyleChangeEventArgs("Font_Name", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property

    Public Property Locked() As Boolean
        Get
            If m_Attributes.ContainsKey("Locked") Then
                Return m_Attributes("Locked")
            ElseIf m_Parent <> "" AndAlso m_Container(m_Parent).hasAttribute("Locked") Then
                Return m_Container(m_Parent).Locked
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.Locked
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).Locked
            Else
                ' Unlocked unless some style in the chain sets Locked.
                Return False
            End If
        End Get
        Set(ByVal Value As Boolean)
            Dim EV As StyleChangeEventArgs
            m_Attributes("Locked") = Value
            EV = New StyleChangeEventArgs("Locked", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property

    Public Property Alignment() As DataGridViewContentAlignment
        Get
            If m_Attributes.ContainsKey("Alignment") Then
                Return m_Attributes("Alignment")
            ElseIf m_Parent <> "" AndAlso m_Container(m_Parent).hasAttribute("Alignment") Then
                Return m_Container(m_Parent).Alignment()
            ElseIf m_ParentStyle IsNot Nothing Then
                Return m_ParentStyle.Alignment
            ElseIf m_Parent <> "" Then
                Return m_Container(m_Parent).Alignment()
            Else
                ' NotSet when no style in the chain sets an alignment.
                Return DataGridViewContentAlignment.NotSet
            End If
        End Get
        Set(ByVal Value As DataGridViewContentAlignment)
            Dim EV As StyleChangeEventArgs

            m_Attributes("Alignment") = Value
            EV = New StyleChangeEventArgs("Alignment", Value)
            RaiseEvent AttributeChanged(Me, EV)
        End Set
    End Property
    Public Property Name() As String
        Get
            ' Returns the same value as Parent, so a clone's name is the parent name of the style
            ' it tracks.
            Return Parent
        End Get
        Set(ByVal value As String)
            ' Ignored unless the style was built as separate, which Clone does; when applied, it
            ' goes through the Parent setter and so clears all local attributes.
            If m_Separate Then
                Parent = value
            End If
        End Set
    End Property
#End Region

End Class
