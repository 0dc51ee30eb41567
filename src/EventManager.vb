''' <summary>
''' Publishes two parameterless events; calling DataAcquisition or Archive raises the matching event
''' synchronously to every subscriber.
''' </summary>
Public Class EventManager
    ' ----- DataAcquisition ----- '
    Public Delegate Sub delDataAcquisition()
    Public Event evtDataAcquisition As delDataAcquisition
    Public Sub DataAcquisition()
        RaiseEvent evtDataAcquisition()
    End Sub
    ' ----- Archive  ----- '
    Public Delegate Sub delArchive()
    Public Event evtArchive As delArchive
    Public Sub Archive()
        RaiseEvent evtArchive()
    End Sub
End Class
