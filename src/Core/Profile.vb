Imports System.Configuration

Namespace Cylaza.Sysatro.CAS.Core
    ''' <summary>Site settings of the profile, read from the appSettings of Web.config.</summary>
    Public Class Profile
        ''' <summary>Base URL of the site's files (patient photos); empty means the site root.</summary>
        Public Shared ReadOnly Property BaseWebPath As String
            Get
                Return ConfigurationManager.AppSettings("BaseWebPath")
            End Get
        End Property
    End Class
End Namespace
