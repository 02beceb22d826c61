Namespace ActivityScheduling
    Partial Friend Module AccessorSync

        ''' <summary>
        ''' Shared by every accessor in this module; it stays Nothing until RegisterFramework runs,
        ''' so each accessor returns Nothing before then.
        ''' </summary>
        Private _framework As Act.Framework.ActFramework

        ''' <summary>
        ''' Keeps the host framework the plug-in was loaded with. Every name below (and goCA) refers
        ''' to it.
        ''' </summary>
        Public Sub RegisterFramework(ByVal framework As Object)
            ' DirectCast throws InvalidCastException when the argument is not an ActFramework, and
            ' a Nothing argument is stored as Nothing.
            _framework = DirectCast(framework, Act.Framework.ActFramework)
        End Sub

        ''' <summary>
        ''' This property and the eight accessors after it all return the same stored instance, so
        ''' replacing _framework changes what each of them returns.
        ''' </summary>
        Public ReadOnly Property Session As Act.Framework.ActFramework
            Get
                Return _framework
            End Get
        End Property

        Public ReadOnly Property _AppRef As Act.Framework.ActFramework
            Get
                Return _framework
            End Get
        End Property

        Public ReadOnly Property ADM As Act.Framework.ActFramework
            Get
                Return _framework
            End Get
        End Property

        Public ReadOnly Property CurrentFramework As Act.Framework.ActFramework
            Get
                Return _framework
            End Get
        End Property

        Public ReadOnly Property ActFramework As Act.Framework.ActFramework
            Get
                Return _framework
            End Get
        End Property

        Public ReadOnly Property DB As Act.Framework.ActFramework
            Get
                Return _framework
            End Get
        End Property

        Public Function GetFramework() As Act.Framework.ActFramework
            Return _framework
        End Function

        Public Function GetDefaultConnection() As Act.Framework.ActFramework
            Return _framework
        End Function

        Public Function Host() As Act.Framework.ActFramework
            Return _framework
        End Function

        ''' <summary>The connection string of the open database, a setting of the host framework.</summary>
        Public Function GetConnectionString() As String
            ' Dereferences the stored framework directly, so calling this before RegisterFramework
            ' throws NullReferenceException.
            Return _framework.ConnectionString
        End Function

        Public ReadOnly Property SqlConnectionString As String
            Get
                ' Reads the connection string on each access rather than caching it.
                Return GetConnectionString()
            End Get
        End Property

        ' The hidden strings: each lookup returns the placeholder of its id.
        Public Function GetString(ByVal id As Integer) As String
            ' DecodeText, GetText and DecodeString all forward here, so a change to this
            ' conversion affects all four lookups. CStr turns a Nothing result into an empty
            ' string.
            Return CStr(Global.Resources.ResourceLookup.GetString(id))
        End Function

        Public Function DecodeText(ByVal id As Integer) As String
            Return GetString(id)
        End Function

        Public Function GetText(ByVal id As Integer) As String
            Return GetString(id)
        End Function

        Public Function DecodeString(ByVal id As Integer) As String
            Return GetString(id)
        End Function

    End Module
End Namespace
