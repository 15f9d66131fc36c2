Imports System.Configuration

''' <summary>Application start: points the data layer at the database and loads the module settings.</summary>
Public Class Global_asax
    Inherits HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        modData.ConnStr = ConfigurationManager.AppSettings("ConnStr")
        modKBCore.ReinitModuleVariables()
    End Sub

End Class
