''' <summary>
''' The application class named by Global.asax: fills the Application entries VehicleCheck reads.
''' </summary>
Public Class [Global]
    Inherits System.Web.HttpApplication

    Sub Application_Start()
        For Each key As String In System.Configuration.ConfigurationManager.AppSettings
            Application(key) = System.Configuration.ConfigurationManager.AppSettings(key)
        Next
        Application("DecisionMaker") = New DecisionLibrary.Welsanex.DecisionLibrary.DecisionMaker()
    End Sub
End Class
