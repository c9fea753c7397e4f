Imports System.IO
Imports System.Xml

''' <summary>
''' The add-in's state: the settings read from user.dat in the Settings folder that the installer
''' writes beside the add-in's DLL, and the file and algorithm chosen in Form2.
''' </summary>
Module modGlobals
    Friend g_Settings As New Dictionary(Of String, String)
    Friend g_SetFold As String = Path.GetDirectoryName(Reflection.Assembly.GetExecutingAssembly().Location) & "\Settings"
    Friend g_FileToHash As String = String.Empty
    Friend g_SelectedHash As String = String.Empty

    ''' <summary>
    ''' Reads user.dat into g_Settings and, while license.xml says Trial, adds LicRestrict from its
    ''' TrialRestriction. A missing or unreadable file throws with its [1xx] code.
    ''' </summary>
    Friend Sub initialize()
        g_Settings = ReadSettingsFromFile(g_SetFold & "\user.dat")
        Dim licDict As Dictionary(Of String, String) = ChkLicenseFile(g_SetFold & "\license.xml")
        If licDict("LicenseType").Equals("Trial") Then
            g_Settings.Add("LicRestrict", licDict("TrialRestriction"))
        End If
    End Sub

    ''' <summary>
    ''' Writes g_Settings back to user.dat in the form the installer writes it.
    ''' </summary>
    Friend Sub saveSettingsFile(sSetFile As String)
        writeSettingsFile(sSetFile, g_Settings)
    End Sub

    ''' <summary>
    ''' The licence file's elements by name, e.g. LicenseType and TrialRestriction.
    ''' </summary>
    Friend Function ChkLicenseFile(sLicFile As String) As Dictionary(Of String, String)
        Dim dictLic As New Dictionary(Of String, String)
        Try
            Dim doc As New XmlDocument
            doc.Load(sLicFile)
            For Each oNode As XmlNode In doc.DocumentElement.SelectNodes("*")
                dictLic(oNode.Name) = oNode.InnerText
            Next
        Catch ex As Exception
            Throw New ApplicationException("Unable to read your xCELLhash license file. [102]")
        End Try
        Return dictLic
    End Function
End Module
