' Stands in for the maker's HomeSeer.Jui.Views library, which cannot be had here.
Namespace Global.HomeSeer.Jui.Views

    ''' <summary>
    ''' A page of settings a plug-in shows.
    ''' </summary>
    Public Class Page
    End Class

    ''' <summary>
    ''' The settings pages of a plug-in.
    ''' </summary>
    Public Class SettingsCollection
    End Class

End Namespace
