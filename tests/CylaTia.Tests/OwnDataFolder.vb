''' <summary>
''' Points the process's WEBMAIL_DATA at an empty data folder of the test's own (with its records
''' folder) for the length of each test, then back at the site's.
''' </summary>
Public MustInherit Class OwnDataFolder
    Implements IDisposable

    Private ReadOnly m_Data As String = IO.Path.Combine(IO.Path.GetTempPath(), "data-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly m_SiteData As String = Environment.GetEnvironmentVariable("WEBMAIL_DATA")

    Protected Sub New()
        IO.Directory.CreateDirectory(IO.Path.Combine(m_Data, "records"))
        Environment.SetEnvironmentVariable("WEBMAIL_DATA", m_Data)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable("WEBMAIL_DATA", m_SiteData)
        IO.Directory.Delete(m_Data, True)
    End Sub

End Class
