Namespace App.Reporting
    ''' ResultBuffer implements it with no "Implements IItem.x" clause, so it has no members.
    Public Interface IItem
    End Interface

    ''' ResultBuffer implements exactly these seven members.
    Public Interface IBuffer
        Property Title As String
        Property Label As String
        Property Path As String
        Property Key As String
        Property Mode As EntryLevel
        Property Current As IItem
        Property IsComplete As Boolean
    End Interface

    Public Class Descriptor
    End Class

    Public Enum EntryLevel
        None
        Information
        Detail
        Warning
        [Error]
        Critical
    End Enum

    <Flags()> Public Enum EntryKind
        Added = 1
        Updated = 2
        Removed = 4
        Skipped = 8
        Duplicate = 16
        Unchanged = 32
    End Enum

    Public Class ErrorContext
        Public Property Source As Object
        Public Property Target As Object
        Public Property Message As String
        Public Property Level As EntryLevel
        Public Property Kind As EntryKind
        Public Property Code As Object
    End Class

    Public MustInherit Class FormatterBase
        Public MustOverride Function FormatMessage(ByVal entry As ErrorContext) As String
        ''' <summary>
        ''' The width of a ruled line: room for the fixed text and the entry's own texts, so every
        ''' dash run of the block fits.
        ''' </summary>
        Protected Function GetLineWidth(ByVal text As String, ByVal entry As ErrorContext) As Integer
            Return 120 + Len(text) + 2 * Len(entry.Source.ToString()) + Len(entry.Message) + Len(CStr(entry.Code))
        End Function
    End Class
End Namespace
