Imports System.IO
Imports System.Xml

''' <summary>
''' The settings file user.dat, written by the installer and read and written back by the add-in:
''' an XML list of settings, encrypted with the machine ID and protected for this machine.
''' </summary>
Module modSettingsFile

    Friend Const g_sAppName As String = "xCELLhash"

    Friend Const g_Salt As String = "YOUR_SALT_HERE"

    ''' <summary>
    ''' Writes the settings TryCnt, LicType, TransID and FileCreateDate of dictSet, in that order,
    ''' which is the form ReadSettingsFromFile reads.
    ''' </summary>
    Friend Sub writeSettingsFile(sSetFile As String, dictSet As Dictionary(Of String, String))
        clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
        clsSymmetricEncr.gSalt = g_Salt
        Dim ms As New MemoryStream

        Dim aSettings As New XmlWriterSettings
        aSettings.Indent = True
        Dim aWriter As XmlWriter = XmlWriter.Create(ms, aSettings)
        aWriter.WriteStartDocument(True)
        aWriter.WriteStartElement("root")
        aWriter.WriteStartElement("settings")
        For Each sName As String In {"TryCnt", "LicType", "TransID", "FileCreateDate"}
            aWriter.WriteStartElement(sName)
            aWriter.WriteString(dictSet(sName))
            aWriter.WriteEndElement()
        Next
        aWriter.WriteEndElement()
        aWriter.WriteEndElement()
        aWriter.WriteEndDocument()
        aWriter.Close()

        Dim sPW As New Security.SecureString
        For Each c As Char In generateMachineID(g_sAppName)
            sPW.AppendChar(c)
        Next

        'file resize dynamic resize with mem stream capacity making sure capacity is evenly divible by 16 
        ms.Capacity = (CInt(ms.Capacity / 16) + 1) * 16

        ' ReadSettingsFromFile undoes this with the same SameLogon scope after decrypting.
        System.Security.Cryptography.ProtectedMemory.Protect(ms.GetBuffer, System.Security.Cryptography.MemoryProtectionScope.SameLogon)

        Dim eArray() As Byte = clsSymmetricEncr.EncryptString2(ms, Nothing, sPW, 0)
        ms.Flush()
        ms.Dispose()
        ms = Nothing
        ' LocalMachine scope must match the Unprotect in ReadSettingsFromFile, and it ties the
        ' file to this machine.
        File.WriteAllBytes(sSetFile, Security.Cryptography.ProtectedData.Protect(eArray, Nothing, Security.Cryptography.DataProtectionScope.LocalMachine))
    End Sub

    ''' <summary>
    ''' This reverses writeSettingsFile's layers in the opposite order, using the same algorithm,
    ''' salt and machine-ID password.
    ''' </summary>
    Friend Function ReadSettingsFromFile(sSetFile As String) As Dictionary(Of String, String)
        Dim dictSet As New Dictionary(Of String, String)
        ' reopen file & read
        Try
            If File.Exists(sSetFile) Then
                Dim sPW As New Security.SecureString
                For Each c As Char In generateMachineID(g_sAppName)
                    sPW.AppendChar(c)
                Next
                clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
                clsSymmetricEncr.gSalt = g_Salt
                Dim eArray() As Byte = Security.Cryptography.ProtectedData.Unprotect(File.ReadAllBytes(sSetFile), Nothing, Security.Cryptography.DataProtectionScope.LocalMachine)
                Dim ms As MemoryStream = clsSymmetricEncr.DecyrptString2(eArray, Nothing, sPW, Nothing, 0)
                System.Security.Cryptography.ProtectedMemory.Unprotect(ms.GetBuffer, System.Security.Cryptography.MemoryProtectionScope.SameLogon)

                Dim doc As New XmlDocument With {.PreserveWhitespace = True}
                doc.LoadXml(System.Text.Encoding.UTF8.GetString(ms.ToArray()).Remove(0, 1).Trim)

                Dim oNodes As XmlNodeList = doc.GetElementsByTagName("settings")
                ' This relies on Indent = True in writeSettingsFile putting each setting on its
                ' own line.
                For Each oNode As String In oNodes.Item(0).InnerXml.Trim().Split(Environment.NewLine)
                    ' Each line must be a single element with no attributes. For example,
                    ' "<TryCnt>00</TryCnt>" gives key Substring(1, 7 - 1) = "TryCnt" and value
                    ' Substring(8, 10 - 7 - 1) = "00". A repeated name makes Add throw, which
                    ' surfaces as the [101] error.
                    dictSet.Add(oNode.Trim().Substring(oNode.Trim().IndexOf("<") + 1, oNode.Trim().IndexOf(">") - 1), oNode.Trim().Substring(oNode.Trim().IndexOf(">") + 1, oNode.Trim().IndexOf("</") - oNode.Trim().IndexOf(">") - 1))
                Next
                ms.Flush()
                ms.Dispose()
                ms = Nothing
            Else
                Throw New ApplicationException("Unable to read your xCELLhash settings file. [101]")
            End If
            Return dictSet
        Catch ex As Exception
            ' Every failure, including a missing key file or bad XML, gives this one message and
            ' drops the inner detail.
            Throw New ApplicationException("Unable to read your xCELLhash settings file. [101]")
        End Try
    End Function

End Module
