Namespace Sollanix.[Global]
    Public Module GlobalFramework
        ''' <summary>The framework that AccessorSync.RegisterFramework keeps.</summary>
        Public ReadOnly Property goCA As Act.Framework.ActFramework
            Get
                ' Read again on every access instead of cached, so it reflects the framework
                ' AccessorSync currently holds.
                Return Global.ActivityScheduling.AccessorSync.CurrentFramework
            End Get
        End Property
    End Module
End Namespace
