Namespace ControlPairs
    ''' <summary>
    ''' Copying this value type copies references, so copies share both controls.
    ''' </summary>
    <Serializable()> _
    Friend Structure ControlPair
        ''' <summary>
        ''' Both fields stay Nothing until assigned.
        ''' </summary>
        Public FirstControl As System.Windows.Forms.Control
        Public SecondControl As System.Windows.Forms.Control
    End Structure
End Namespace
