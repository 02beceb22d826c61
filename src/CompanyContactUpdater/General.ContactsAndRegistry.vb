Imports System.IO
Imports Microsoft.Win32

Namespace CompanyContactUpdater
	Partial Public Module General

		Friend Sub UpdateContactEntry(ByVal fileName As Object, ByVal folderPath As Object, ByVal entryValue As Object)

			Dim Text As String = ""

			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text = Text & "" & Replace(entryValue, "", "") & ""
			Text &= ""
			Text &= ""
			Text = Text & "" & Replace(entryValue, "", "") & ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""
			Text &= ""

			' An empty folderPath makes the Mid start position zero, which Mid rejects with an
			' exception.
			If Mid(folderPath, Len(folderPath), 1) <> "\" Then
				' The separator is added so the file name joins as a child, e.g. "C:\Data" with
				' "a.txt" gives "C:\Data\a.txt", not "C:\Dataa.txt".
				folderPath = folderPath & "\"
			End If

			' An existing file is never overwritten, so a later entryValue does not reach a file
			' that is already there.
			If Not File.Exists(folderPath & fileName & "") Then
				Dim writer = File.CreateText(folderPath & fileName & "")
				writer.Write(Text)
				writer.Close()
			End If

		End Sub

		Friend Function IsInternetConnected() As Boolean

			Dim flags As Long

			Dim state As Integer
			If InternetGetConnectedState(state, 0) Then

				flags = state

			Else
				' A failed call counts as offline, whatever state holds.
				Return False
			End If

			' True when any of bits 1, 2, 4 or 16 is set; any other flag alone gives False.
			If (flags And 2) <> 0 Then

				Return True

			ElseIf (flags And 1) <> 0 Then

				Return True

			ElseIf (flags And 4) <> 0 Then

				Return True

			ElseIf (flags And 16) <> 0 Then

				Return True

			Else

				Return False

			End If

		End Function

		Friend Function CheckConnectivity() As Boolean

			Return GeneralFunctions.ConnectedToVPN()

		End Function

		Friend Function SetRegistryValue(ByVal hive As RegistryHive, ByVal path As Object, ByVal valueName As Object, ByVal value As Object, Optional ByVal supressErrors As Boolean = False) As Boolean

			Try

				' The RegistryHive members have no zero value, so an unset hive falls back to
				' CurrentUser here only.
				If hive = 0 Then
					hive = RegistryHive.CurrentUser
				End If

				Dim baseKey As RegistryKey = Nothing

				Dim currentKey As RegistryKey = Nothing

				Select Case hive
					Case RegistryHive.ClassesRoot
						baseKey = Registry.ClassesRoot
					Case RegistryHive.CurrentUser
						baseKey = Registry.CurrentUser
					Case RegistryHive.LocalMachine
						baseKey = Registry.LocalMachine
					Case RegistryHive.Users
						baseKey = Registry.Users
					Case RegistryHive.PerformanceData
						baseKey = Registry.PerformanceData
					Case RegistryHive.CurrentConfig
						baseKey = Registry.CurrentConfig
					Case RegistryHive.DynData
						baseKey = Registry.PerformanceData
				End Select

				' Each backslash-separated part is one key level, e.g. "Software\App\Settings"
				' gives three levels.
				Dim Keys() As String = Split(path, "\", -1, CompareMethod.Text)

				For index = 0 To Keys.Length - 1

					' CreateSubKey succeeds whether or not the key exists, and the writable reopen
					' is needed both to create the next level and for SetValue.
					If currentKey Is Nothing Then
						baseKey.CreateSubKey(Keys(index))
						currentKey = baseKey.OpenSubKey(Keys(index), True)
					Else
						currentKey.CreateSubKey(Keys(index))
						currentKey = currentKey.OpenSubKey(Keys(index), True)
					End If

				Next

				' SetValue picks the registry type from the runtime type of value, so an Integer
				' is stored as a DWORD and a String as text.
				currentKey.SetValue(valueName, value)

				Return True

			Catch ex As Exception

				' supressErrors only hides the dialog; the result is False either way.
				If Not supressErrors Then

					MsgBox("Error Getting Registry Key value." & vbNewLine & vbNewLine & "Value=" & valueName & vbNewLine & "Hive(path)=" & [Enum].GetName(GetType(RegistryHive), hive) & vbNewLine & vbNewLine & "Error=" & ex.ToString)

				End If

				Return False

			End Try

		End Function

		''' <summary>
		''' With no handler here, any failure reaches the caller as an exception.
		''' </summary>
		Friend Function SetRegistryValueQuietly(ByVal hive As RegistryHive, ByVal path As Object, ByVal valueName As Object, ByVal value As Object, Optional ByVal supressErrors As Boolean = False) As Boolean

			Dim baseKey As RegistryKey = Nothing

			Dim currentKey As RegistryKey = Nothing

			Select Case hive
				Case RegistryHive.ClassesRoot
					baseKey = Registry.ClassesRoot
				Case RegistryHive.CurrentUser
					baseKey = Registry.CurrentUser
				Case RegistryHive.LocalMachine
					baseKey = Registry.LocalMachine
				Case RegistryHive.Users
					baseKey = Registry.Users
				Case RegistryHive.PerformanceData
					baseKey = Registry.PerformanceData
				Case RegistryHive.CurrentConfig
					baseKey = Registry.CurrentConfig
				Case RegistryHive.DynData
					baseKey = Registry.PerformanceData
			End Select

			Dim Keys() As String = Split(path, "\", -1, CompareMethod.Text)

			For index = 0 To Keys.Length - 1

				If currentKey Is Nothing Then
					baseKey.CreateSubKey(Keys(index))
					currentKey = baseKey.OpenSubKey(Keys(index), True)
				Else
					currentKey.CreateSubKey(Keys(index))
					currentKey = currentKey.OpenSubKey(Keys(index), True)
				End If

			Next

			currentKey.SetValue(valueName, value)

			Return True

		End Function

		''' <summary>
		''' Every failure returns False without a message.
		''' </summary>
		Friend Function SetRegistryIntValue(ByVal hive As RegistryHive, ByVal path As Object, ByVal valueName As Object, ByVal value As Integer) As Boolean

			Try

				Dim baseKey As RegistryKey = Nothing

				Dim currentKey As RegistryKey = Nothing

				Select Case hive
					Case RegistryHive.ClassesRoot
						baseKey = Registry.ClassesRoot
					Case RegistryHive.CurrentUser
						baseKey = Registry.CurrentUser
					Case RegistryHive.LocalMachine
						baseKey = Registry.LocalMachine
					Case RegistryHive.Users
						baseKey = Registry.Users
					Case RegistryHive.PerformanceData
						baseKey = Registry.PerformanceData
					Case RegistryHive.CurrentConfig
						baseKey = Registry.CurrentConfig
					Case RegistryHive.DynData
						baseKey = Registry.PerformanceData
				End Select

				Dim Keys() As String = Split(path, "\", -1, CompareMethod.Text)

				For index = 0 To Keys.Length - 1

					If currentKey Is Nothing Then
						baseKey.CreateSubKey(Keys(index))
						currentKey = baseKey.OpenSubKey(Keys(index), True)
					Else
						currentKey.CreateSubKey(Keys(index))
						currentKey = currentKey.OpenSubKey(Keys(index), True)
					End If

				Next

				currentKey.SetValue(valueName, value)

				Return True

			Catch ex As Exception

				Return False

			End Try

		End Function

		''' <summary>
		''' Like SetRegistryIntValue, this creates the path and writes value as a DWORD; it returns
		''' False on any failure.
		''' </summary>
		Friend Function WriteRegistryIntValue(ByVal hive As RegistryHive, ByVal path As Object, ByVal valueName As Object, ByVal value As Integer) As Boolean

			Try

				Dim baseKey As RegistryKey = Nothing

				Dim currentKey As RegistryKey = Nothing

				Select Case hive
					Case RegistryHive.ClassesRoot
						baseKey = Registry.ClassesRoot
					Case RegistryHive.CurrentUser
						baseKey = Registry.CurrentUser
					Case RegistryHive.LocalMachine
						baseKey = Registry.LocalMachine
					Case RegistryHive.Users
						baseKey = Registry.Users
					Case RegistryHive.PerformanceData
						baseKey = Registry.PerformanceData
					Case RegistryHive.CurrentConfig
						baseKey = Registry.CurrentConfig
					Case RegistryHive.DynData
						baseKey = Registry.PerformanceData
				End Select

				Dim Keys() As String = Split(path, "\", -1, CompareMethod.Text)

				For index = 0 To Keys.Length - 1

					If currentKey Is Nothing Then
						baseKey.CreateSubKey(Keys(index))
						currentKey = baseKey.OpenSubKey(Keys(index), True)
					Else
						currentKey.CreateSubKey(Keys(index))
						currentKey = currentKey.OpenSubKey(Keys(index), True)
					End If

				Next

				currentKey.SetValue(valueName, value)

				Return True

			Catch ex As Exception

				Return False

			End Try

		End Function

	End Module

End Namespace
