Imports System.Runtime.CompilerServices

Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        <MethodImpl(MethodImplOptions.NoInlining)> _
        Public Function GetTypeCategory(ByVal e As Type) As FieldKind2
            Dim s As String = DirectCast(NormalizeName(ReadTypeName(e)), String)

            ' Any type name not listed falls through to Text, so an unlisted numeric or date type
            ' is treated as text and never rejected.
            Select Case s
                Case DecodeString(22450), DecodeString(22480)
                    Return FieldKind2.Text
                Case DecodeString(21930), DecodeString(22496), DecodeString(22528), DecodeString(22546), _
                     DecodeString(22574), DecodeString(22602), DecodeString(22616), DecodeString(22630)
                    Return FieldKind2.WholeNumber
                Case DecodeString(21958), DecodeString(22644), DecodeString(22674), DecodeString(22690)
                    Return FieldKind2.Number
                Case DecodeString(22708), DecodeString(22734)
                    Return FieldKind2.DateValue
                Case DecodeString(22746), DecodeString(22780)
                    Return FieldKind2.Identifier
                Case DecodeString(21990), DecodeString(22800)
                    Return FieldKind2.Flag
                Case Else
                    Return FieldKind2.Text
            End Select
        End Function

        <MethodImpl(MethodImplOptions.NoInlining)> _
        Public Function GetValueCategory(ByVal e As Object) As FieldKind2
            ' A null value matches no TypeOf test and ends as Text. Only a boxed Integer or Double
            ' counts as a number, so Long, Decimal or Single values also become Text, and no value
            ' is ever classed as Identifier.
            If TypeOf e Is String Then
                Return FieldKind2.Text
            ElseIf TypeOf e Is Integer Then
                Return FieldKind2.WholeNumber
            ElseIf TypeOf e Is Double Then
                Return FieldKind2.Number
            ElseIf TypeOf e Is DateTime Then
                Return FieldKind2.DateValue
            ElseIf TypeOf e Is Boolean Then
                Return FieldKind2.Flag
            Else
                Return FieldKind2.Text
            End If
        End Function

    End Module
End Namespace
