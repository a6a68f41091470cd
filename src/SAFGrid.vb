' Declares the option enumerations the grid uses: marquee and multi-line display styles, add-new
' row states, the two unbound data modes and the comparison codes for unbound seeks.
Option Strict Off
Option Explicit On

Public Enum MarqueeStyleConstants
    dbgDottedCellBorder
    dbgSolidCellBorder
    dbgHighlightCell
    dbgHighlightRow
    dbgHighlightRowRaiseCell
    dbgNoMarquee
    dbgFloatingEditor
    dbgDottedRowBorder
End Enum

Public Enum MultipleLinesConstants
    dbgDisabled
    dbgMultipleVariable
    dbgMultipleFixed
End Enum

Public Enum SGridAddNewModeConstants
    NoAddNew
    AddNewCurrent
    AddNewPending
End Enum

Public Enum SGridDataModeConstants
    ''' <summary>
    ''' The explicit values 2 and 4 fix each mode's stored number, and each mode carries an
    ''' alternate name in a Description attribute.
    ''' </summary>
    <System.ComponentModel.Description("dbgUnboundEx")> DataModeNormal = 2
    <System.ComponentModel.Description("dbgUnboundSt")> DataModeXArray = 4
End Enum

Public Enum UnboundFindConstants
    dbgSeekLT = -1
    dbgSeekLE = -2
    dbgSeekEQ = -3
    dbgSeekGE = -4
    dbgSeekGT = -5
    dbgSeekPartialEQ = -6
End Enum
