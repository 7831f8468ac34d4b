Imports System.Xml
Namespace Global.twWebConfig
    ''' <summary>
    ''' Loads one web application's web.config from under the IIS web root, edits the impersonation
    ''' settings in memory, and writes them back to the same file only when Save is called.
    ''' </summary>
    Public Class twWebConfiguration
        Private msFileName As String
        Private moDocument As XmlDocument

        Public Sub New(ByVal sApplication As String)
            Dim sWebRoot As String
            ' If the IIS key or its value is absent, OpenSubKey or GetValue gives Nothing and this
            ' line throws before any file is read.
            sWebRoot = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\InetStp").GetValue("PathWWWRoot").ToString()
            ' The application name is a folder under the expanded web root; if that folder is
            ' missing, Load throws DirectoryNotFoundException, as the tests expect for DA21.
            msFileName = System.IO.Path.Combine(Environment.ExpandEnvironmentVariables(sWebRoot), sApplication, "web.config")
            moDocument = New XmlDocument()
            ' Keeping whitespace lets Save write the file back with its layout intact, so only the
            ' edited element changes in the output.
            moDocument.PreserveWhitespace = True
            moDocument.Load(msFileName)
        End Sub

        Public Sub TurnOnImpersonation(ByVal sUserName As String, ByVal sPassword As String)
            Dim oIdentity As XmlElement = GetIdentityElement()
            oIdentity.SetAttribute("impersonate", "true")
            oIdentity.SetAttribute("userName", sUserName)
            oIdentity.SetAttribute("password", sPassword)
        End Sub

        Public Sub TurnOffImpersonation()
            Dim oIdentity As XmlElement = GetIdentityElement()
            oIdentity.SetAttribute("impersonate", "false")
            ' Removing the credentials rather than blanking them leaves just impersonate="false"
            ' on the element.
            oIdentity.RemoveAttribute("userName")
            oIdentity.RemoveAttribute("password")
        End Sub

        Public Sub Save()
            moDocument.Save(msFileName)
        End Sub

        ''' <summary>
        ''' Walks configuration, then system.web, then identity from the document root, appending
        ''' any missing level as the last child of its parent. The caller therefore always gets an
        ''' identity element, and a new system.web lands after existing siblings such as
        ''' appSettings.
        ''' </summary>
        Private Function GetIdentityElement() As XmlElement
            Dim oParent As XmlNode = moDocument
            For Each sName As String In New String() {"configuration", "system.web", "identity"}
                ' A bare name makes SelectSingleNode match only a direct child, so an identity
                ' element nested anywhere else is ignored and a new one is added.
                Dim oChild As XmlNode = oParent.SelectSingleNode(sName)
                If IsNothing(oChild) Then oChild = oParent.AppendChild(moDocument.CreateElement(sName))
                oParent = oChild
            Next
            Return CType(oParent, XmlElement)
        End Function
    End Class
End Namespace
