' Resolves a list of accessor names against every accessor the primary manager knows, optionally
' merges the result with the record's current accessors, and stores the outcome through whichever
' manager fits the record's runtime type. Matching accessors are collected first. The remove flag
' subtracts them from the record's existing set, and the add flag appends those not already
' present. With neither flag, the matched list replaces the existing one. A local flag tracks
' whether any step changed or matched something, and only then are the store and the closing call
' on record performed.
Imports Act.Framework.Contacts
Imports Act.Framework.MutableEntities

Namespace ActivityScheduling
    Partial Friend Module AccessorSync
        ''' <summary>
        ''' record is taken ByVal, so the replacements written back through copyBack below change
        ''' only the local reference, never the caller's variable. accessorNames is indexed as an
        ''' Object() array. When both flags are set, removal runs first and its result feeds the add
        ''' step.
        ''' </summary>
        Public Sub SyncContactAccessors(ByVal accessorNames As Object, ByVal record As Object, Optional ByVal Unloading As Boolean = False, Optional ByVal addToExisting As Boolean = False, Optional ByVal removeFromExisting As Boolean = False)
            Dim Singles As List(Of Accessor)
            Dim Accessors As Accessor()
            ' Copied starts False and is set by whichever branch runs; while it stays False
            ' nothing is stored and the closing call on record is skipped.
            Dim Copied As Boolean
            Dim AllSingles As List(Of Accessor)
            Dim pSingles As List(Of Accessor)
            Dim MatchedSingles As List(Of Accessor)
            Dim CopySingle As Boolean

            Try
                ' When a flag read from record is True, record receives the same no-argument call
                ' made at the end; any failure here is ignored and processing continues.
                If CBool(NewLateBinding.LateGet(record, Nothing, GetString(26386), New Object() {}, Nothing, Nothing, Nothing)) Then
                    NewLateBinding.LateCall(record, Nothing, GetString(7710), New Object() {}, Nothing, Nothing, Nothing, True)
                End If
            Catch ex As Exception
            End Try

            Singles = New List(Of Accessor)
            ' Accessors is fetched once and reused by the plain name match further down.
            Accessors = CType(AllAccessors(PrimaryManager(Host())), Accessor())
            ' Exit For adds each accessor at most once, even if accessorNames lists its name twice.
            ' accessorNames must be an Object() array, or the cast fails.
            For i As Integer = 0 To Accessors.Length - 1
                For j As Integer = 0 To CType(accessorNames, Array).Length - 1
                    ' Both sides pass through ToText, CleanText and NormalizeText, so names that
                    ' differ only in what those helpers strip still match.
                    If NormalizeText(CleanText(ToText(CType(accessorNames, Object())(j)))) = NormalizeText(CleanText(ToText(AccessorValue(Accessors(i))))) Then
                        Singles.Add(Accessors(i))
                        Exit For
                    End If
                Next
            Next

            Copied = False
            ' Example: existing accessors A, B, C and names B give Singles B; after this block
            ' Singles is A, C and Copied is True. If no existing entry matches, Singles still
            ' becomes the full existing list but Copied stays False, so nothing is saved.
            If removeFromExisting Then
                AllSingles = New List(Of Accessor)
                ' Two lookups by different method names are tried in turn; the second runs only if
                ' the first throws.
                Try
                    Dim args As Object() = New Object() {record}
                    Dim copyBack As Boolean() = New Boolean() {True}
                    ' copyBack lets the call replace record. If both lookups fail, the list stays empty
                    ' and nothing is removed or saved.
                    Dim result As Object = NewLateBinding.LateGet(PrimaryManager(Host()), Nothing, GetString(26400), args, Nothing, Nothing, copyBack)
                    If copyBack(0) Then
                        record = args(0)
                    End If
                    AllSingles.AddRange(CType(result, IEnumerable(Of Accessor)))
                Catch ex As Exception
                    Try
                        Dim args As Object() = New Object() {record}
                        Dim copyBack As Boolean() = New Boolean() {True}
                        Dim result As Object = NewLateBinding.LateGet(PrimaryManager(Host()), Nothing, GetString(26428), args, Nothing, Nothing, copyBack)
                        If copyBack(0) Then
                            record = args(0)
                        End If
                        AllSingles.AddRange(CType(result, IEnumerable(Of Accessor)))
                    Catch ex2 As Exception
                    End Try
                End Try

                ' Walking AllSingles backward keeps indexes valid after RemoveAt; a forward loop
                ' would skip the entry that slides into the removed slot.
                For i As Integer = AllSingles.Count - 1 To 0 Step -1
                    For j As Integer = 0 To Singles.Count - 1
                        ' Matching is exact on value and kind here, unlike the normalized text
                        ' match against accessorNames.
                        If AccessorValue(AllSingles(i)) = AccessorValue(Singles(j)) And AccessorKind(AllSingles(i)) = AccessorKind(Singles(j)) Then
                            AllSingles.RemoveAt(i)
                            Copied = True
                            Exit For
                        End If
                    Next
                Next
                Singles = AllSingles
            End If

            If addToExisting Then
                pSingles = New List(Of Accessor)
                ' Same two-step lookup as the removal branch, run again so pSingles reflects
                ' record after any replacement made above.
                Try
                    Dim args As Object() = New Object() {record}
                    Dim copyBack As Boolean() = New Boolean() {True}
                    Dim result As Object = NewLateBinding.LateGet(PrimaryManager(Host()), Nothing, GetString(26400), args, Nothing, Nothing, copyBack)
                    If copyBack(0) Then
                        record = args(0)
                    End If
                    pSingles.AddRange(CType(result, IEnumerable(Of Accessor)))
                Catch ex As Exception
                    Try
                        Dim args As Object() = New Object() {record}
                        Dim copyBack As Boolean() = New Boolean() {True}
                        Dim result As Object = NewLateBinding.LateGet(PrimaryManager(Host()), Nothing, GetString(26428), args, Nothing, Nothing, copyBack)
                        If copyBack(0) Then
                            record = args(0)
                        End If
                        pSingles.AddRange(CType(result, IEnumerable(Of Accessor)))
                    Catch ex2 As Exception
                    End Try
                End Try

                ' Example: existing A and names A, B give Singles A, B; A is found in pSingles, B
                ' is appended, so pSingles is A, B and Copied is True.
                For i As Integer = 0 To Singles.Count - 1
                    CopySingle = False
                    For j As Integer = 0 To pSingles.Count - 1
                        If AccessorValue(pSingles(j)) = AccessorValue(Singles(i)) And AccessorKind(pSingles(j)) = AccessorKind(Singles(i)) Then
                            CopySingle = True
                            Exit For
                        End If
                    Next
                    If Not CopySingle Then
                        pSingles.Add(Singles(i))
                        Copied = True
                    End If
                Next
                ' Copied may already be True from the removal step, in which case Singles becomes
                ' pSingles even when nothing was appended here.
                If Copied Then
                    Singles = pSingles
                End If
            End If

            ' With neither flag, the matched accessors replace the record's set outright.
            If Not removeFromExisting And Not addToExisting Then
                MatchedSingles = New List(Of Accessor)
                ' Unlike the first loop, names are outer, there is no Exit For, and only
                ' NormalizeText is applied. A name listed twice adds its accessor twice, and every
                ' accessor with an equal normalized value is added. If nothing matches, Copied
                ' stays False, so an empty match leaves the stored accessors untouched rather than
                ' clearing them.
                For i As Integer = 0 To CType(accessorNames, Array).Length - 1
                    For j As Integer = 0 To Accessors.Length - 1
                        If NormalizeText(CType(accessorNames, Object())(i)) = NormalizeText(AccessorValue(Accessors(j))) Then
                            MatchedSingles.Add(Accessors(j))
                            Copied = True
                        End If
                    Next
                Next
                If Copied Then
                    Singles = MatchedSingles
                End If
            End If

            If Copied Then
                ' Chooses the manager by the runtime type name of record. Types that match no name
                ' store nothing.
                If record.GetType().ToString().Equals(GetString(1648)) Then
                    ' The store is skipped when either the access type or the contact type of
                    ' record equals the value cast from 1.
                    If AccessTypeOf(CType(record, Contact)) <> CType(1, AccessType) And ContactTypeOf(CType(record, Contact)) <> CType(1, ContactType) Then
                        Try
                            Dim args As Object() = New Object() {record, Singles.ToArray()}
                            ' Only record is written back; the accessor array is passed in only.
                            Dim copyBack As Boolean() = New Boolean() {True, False}
                            ' Only when the fallback method also throws is the error shown to the
                            ' user; the other record types below try one method and fail silently.
                            NewLateBinding.LateCall(PrimaryManager(Host()), Nothing, GetString(26470), args, Nothing, Nothing, copyBack, True)
                            If copyBack(0) Then
                                record = args(0)
                            End If
                        Catch ex As Exception
                            Try
                                Dim args As Object() = New Object() {record, Singles.ToArray()}
                                Dim copyBack As Boolean() = New Boolean() {True, False}
                                NewLateBinding.LateCall(PrimaryManager(Host()), Nothing, GetString(26498), args, Nothing, Nothing, copyBack, True)
                                If copyBack(0) Then
                                    record = args(0)
                                End If
                            Catch ex2 As Exception
                                MsgBox(ErrorText(ex) & GetString(4644) & ErrorDetail(ex), MsgBoxStyle.OkOnly, Nothing)
                            End Try
                        End Try
                    End If
                ElseIf record.GetType().ToString().Equals(GetString(26540)) Then
                    Try
                        Dim args As Object() = New Object() {record, Singles.ToArray()}
                        Dim copyBack As Boolean() = New Boolean() {True, False}
                        NewLateBinding.LateCall(SecondManager(Host()), Nothing, GetString(26470), args, Nothing, Nothing, copyBack, True)
                        If copyBack(0) Then
                            record = args(0)
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf record.GetType().ToString().Equals(GetString(1684)) Then
                    Try
                        Dim args As Object() = New Object() {record, Singles.ToArray()}
                        Dim copyBack As Boolean() = New Boolean() {True, False}
                        NewLateBinding.LateCall(ThirdManager(Host()), Nothing, GetString(26470), args, Nothing, Nothing, copyBack, True)
                        If copyBack(0) Then
                            record = args(0)
                        End If
                    Catch ex As Exception
                    End Try
                ElseIf record.GetType().ToString().Equals(GetString(20508)) Then
                    Try
                        Dim args As Object() = New Object() {record, Singles.ToArray()}
                        Dim copyBack As Boolean() = New Boolean() {True, False}
                        NewLateBinding.LateCall(FourthManager(Host()), Nothing, GetString(26470), args, Nothing, Nothing, copyBack, True)
                        If copyBack(0) Then
                            record = args(0)
                        End If
                    Catch ex As Exception
                    End Try
                End If

                Try
                    ' Unloading suppresses this closing call; like the opening one, any exception
                    ' from it is ignored.
                    If Not Unloading Then
                        NewLateBinding.LateCall(record, Nothing, GetString(7710), New Object() {}, Nothing, Nothing, Nothing, True)
                    End If
                Catch ex As Exception
                End Try
            End If
        End Sub
    End Module
End Namespace
