' Maps either a type or a runtime value to a FieldDataKind category. GetTypeCategory reads and
' normalizes the type's name, then compares it against groups of decoded strings, one group per
' category. GetValueCategory instead tests the value's runtime type directly. Both return Text for
' anything they do not recognize.
Imports System.Runtime.CompilerServices

Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        <MethodImpl(MethodImplOptions.NoInlining)> _
        Public Function GetTypeCategory(ByVal type As Type) As FieldDataKind
            ' The name is normalized before matching, so the Case strings are compared against the
            ' normalized form. DirectCast throws if NormalizeName returns something other than a
            ' String.
            Dim typeName As String = DirectCast(NormalizeName(ReadTypeName(type)), String)

            Select Case typeName
                Case DecodeString(22450), DecodeString(22480)
                    Return FieldDataKind.Text
                Case DecodeString(21930), DecodeString(22496), DecodeString(22528), DecodeString(22546), _
                     DecodeString(22574), DecodeString(22602), DecodeString(22616), DecodeString(22630)
                    Return FieldDataKind.WholeNumber
                Case DecodeString(21958), DecodeString(22644), DecodeString(22674), DecodeString(22690)
                    Return FieldDataKind.Number
                Case DecodeString(22708), DecodeString(22734)
                    Return FieldDataKind.DateValue
                Case DecodeString(22746), DecodeString(22780)
                    Return FieldDataKind.Identifier
                Case DecodeString(21990), DecodeString(22800)
                    Return FieldDataKind.Flag
                ' An unmatched type name defaults to Text, the same fallback GetValueCategory
                ' uses.
                Case Else
                    Return FieldDataKind.Text
            End Select
        End Function

        <MethodImpl(MethodImplOptions.NoInlining)> _
        Public Function GetValueCategory(ByVal value As Object) As FieldDataKind
            ' A Nothing value matches none of the tests and yields Text. Only exact Integer and
            ' Double match, so a Long or Single value also falls through to Text.
            If TypeOf value Is String Then
                Return FieldDataKind.Text
            ElseIf TypeOf value Is Integer Then
                Return FieldDataKind.WholeNumber
            ElseIf TypeOf value Is Double Then
                Return FieldDataKind.Number
            ElseIf TypeOf value Is DateTime Then
                Return FieldDataKind.DateValue
            ElseIf TypeOf value Is Boolean Then
                Return FieldDataKind.Flag
            Else
                Return FieldDataKind.Text
            End If
        End Function

    End Module
End Namespace
