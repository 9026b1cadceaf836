''' <summary>
''' The application's settings, loaded through DataProvider.LoadSettings and kept in the ASP.NET
''' cache under the appSettings key CacheKey, until the settings screen removes that entry after
''' saving.
''' </summary>
Public Class SettingsProvider
    Inherits ApplicationSettings

    Public Sub New()
        Dim Key As String = System.Configuration.ConfigurationSettings.AppSettings("CacheKey")
        Dim Loaded As ApplicationSettings = System.Web.HttpRuntime.Cache(Key)
        If Loaded Is Nothing Then
            Loaded = New DataProvider().LoadSettings()
            System.Web.HttpRuntime.Cache.Insert(Key, Loaded)
        End If
        For Each f As System.Reflection.FieldInfo In GetType(ApplicationSettings).GetFields()
            f.SetValue(Me, f.GetValue(Loaded))
        Next
    End Sub
End Class
