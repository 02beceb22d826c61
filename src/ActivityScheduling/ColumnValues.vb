Namespace ActivityScheduling
    ''' <summary>
    ''' Every property starts as Nothing until a caller sets it, and nothing in this class fills in
    ''' or checks any of them.
    ''' </summary>
    Public Class ColumnValues
        Public Property LastModified As String
        Public Property Name As String
        Public Property Classification As String
        Public Property Notes As String
        Public Property CallStatus As String
        Public Property Address As String
        Public Property Fax As String
        Public Property Website As String
        Public Property Email As String
        Public Property Phone As String
        Public Property FieldNames As String()
        Public Property FieldValues As String()
        ''' <summary>How many FieldNames (paired by index with FieldValues) there are.</summary>
        Public Function FieldCount() As Integer
            ' Only FieldNames is counted, so the length of FieldValues is never compared. If
            ' FieldNames has not been set, this throws NullReferenceException.
            Return FieldNames.Length
        End Function
    End Class
End Namespace
