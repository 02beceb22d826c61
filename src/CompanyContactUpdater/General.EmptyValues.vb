Namespace CompanyContactUpdater
Partial Public Module General

    ''' <summary>
    ''' Compared only when the value's text is exactly two characters long, so "00" counts as empty,
    ''' while "000" or " 00" does not.
    ''' </summary>
    Private Const TWO_CHAR_VALUE As String = "00"

    Friend Function IsEmptyValue(ByVal value As Object) As Boolean
        Dim _returnValue As Boolean = False

        ' DBNull is checked first, so a database null always counts as empty before any other test
        ' runs.
        If TypeOf value Is DBNull Then
            _returnValue = True
        ElseIf TypeOf value Is Boolean Then
            ' A Boolean is returned as it is, so True counts as empty and False does not.
            _returnValue = CBool(value)
        ElseIf value Is Nothing Then
            ' Nothing gives False. This branch must stay ahead of the late-bound branch, where
            ' value.Value would fail on Nothing.
            _returnValue = False
        ElseIf TypeOf value Is Integer Then
            ' Only positive Integers count as empty. Other numeric types, such as Long, fall
            ' through to the late-bound branch.
            If CInt(value) > 0 Then
                _returnValue = True
            Else
                _returnValue = False
            End If
        Else
            ' Value is resolved at run time, so an object without that member throws and the Catch
            ' returns False.
            Try
                If value.Value.ToString() = "" Then
                    _returnValue = True
                ElseIf Trim(Mid(value.Value.ToString(), 1, 3)) = Constants.HOME Then
                    _returnValue = True
                ElseIf Trim(Mid(value.Value.ToString(), 1, 4)) = Constants.CELL Then
                    _returnValue = True
                ElseIf Trim(Mid(value.Value.ToString(), 1, 8)) = Constants.SPHON Then
                    _returnValue = True
                ElseIf Len(value.Value.ToString()) = 1 And Trim(value.Value.ToString()) = Constants.FAX Then
                    _returnValue = True
                ElseIf Len(value.Value.ToString()) = 1 And Trim(value.Value.ToString()) = Constants.OTHER Then
                    _returnValue = True
                ElseIf Len(value.Value.ToString()) = 1 And Trim(value.Value.ToString()) = Chr(48) Then
                    _returnValue = True
                ElseIf Len(value.Value.ToString()) = 2 And Trim(value.Value.ToString()) = TWO_CHAR_VALUE Then
                    _returnValue = True
                Else
                    _returnValue = False
                End If
            Catch ex As Exception
                _returnValue = False
            End Try
        End If

        Return _returnValue
    End Function

End Module
End Namespace
