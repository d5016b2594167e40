' Stands in for the maker's HSCF library, which cannot be had here.
Namespace Global.HSCF.Communication.ScsServices.Client

    ''' <summary>
    ''' The client end of a connection to a plug-in process.
    ''' </summary>
    Public Interface IScsServiceClient
        Event Disconnected As EventHandler
    End Interface

End Namespace
