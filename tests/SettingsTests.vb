Imports xCELLhash.modGlobals
Imports xCELLhash.modGetSystemInfo
Imports xCELLhash

''' <summary>The settings file the installer and the add-in share, and the hashing they both use.</summary>
Public Class SettingsTests

    <Fact>
    Public Sub CommitsUserDatIsReadByTheAddinAndASavedCountReadsBack()
        ' After a fresh install, initialize loads user.dat into g_Settings, with LicRestrict 25
        ' taken from the shipped licence.
        Fresh()
        Install()
        initialize()
        Assert.Equal({"00", "Trial", "", "25"}, {g_Settings("TryCnt"), g_Settings("LicType"), g_Settings("TransID"), g_Settings("LicRestrict")})
        ' A changed count is saved and read back by the installer's own reader, with the keys in
        ' the same order as Commit wrote them.
        g_Settings("TryCnt") = "09"
        saveSettingsFile(g_SetFold & "\user.dat")
        Dim dictSet = xCELLhash.modSettingsFile.ReadSettingsFromFile(g_SetFold & "\user.dat")
        Assert.Equal({"TryCnt", "LicType", "TransID", "FileCreateDate"}, dictSet.Keys)
        Assert.Equal("09", dictSet("TryCnt"))
    End Sub

    <Fact>
    Public Sub MyHasherGivesKnownDigestsOfTextAndFiles()
        Dim known = {"900150983CD24FB0D6963F7D28E17F72", "A9993E364706816ABA3E25717850C26C9CD0D89D",
                     "BA7816BF8F01CFEA414140DE5DAE2223B00361A396177A9CB410FF61F20015AD",
                     "CB00753F45A35E8BB5A03D699AC65007272C32AB0EDED1631A8B605A43FF5BED8086072BA1E7CC2358BAECA134C825A7",
                     "DDAF35A193617ABACC417349AE20413112E6FA4E89A97EA20A9EEEE64B55D39A2192992A274FC1A836BA3C23A3FEEBBD454D4423643CE80E2A9AC94FA54CA49F"}
        ' Each algorithm's digest of "abc" comes back as upper-case hex, in the order the list
        ' gives.
        Assert.Equal(known, {"MD5", "SHA1", "SHA256", "SHA384", "SHA512"}.Select(Function(a) myHasher("abc", False, a)))
        Dim name = NewFolder() & "abc.txt"
        File.WriteAllText(name, "abc")
        ' True makes myHasher read the named file, so a file holding "abc" gives the same SHA256
        ' digest as the text.
        Assert.Equal(known(2), myHasher(name, True, "SHA256"))
        ' A missing file gives a message as the result instead of an exception.
        Assert.Equal("File not found. Unable to hash.", myHasher(name & ".missing", True, "MD5"))
    End Sub

    <Fact>
    Public Sub AKeyFileWithMetadataKeepsItsKeyThroughUnprotectAndRead()
        Dim keyFile = NewFolder() & "key.bin"
        ' A protected key file is generated with the metadata "ABC" and then unprotected. ReadKey
        ' with a length of 3 returns the metadata and loads the bytes after it as the algorithm's
        ' key.
        clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
        clsSymmetricEncr.ProtectKey = True
        clsSymmetricEncr.GenerateKey(keyFile, "ABC")
        clsSymmetricEncr.changeKeyProtection(False, keyFile, "ABC")
        clsSymmetricEncr.ProtectKey = False
        Dim algorithm = Security.Cryptography.SymmetricAlgorithm.Create("RIJNDAEL")
        Assert.Equal("ABC", clsSymmetricEncr.ReadKey(algorithm, keyFile, 3))
        Assert.Equal(File.ReadAllBytes(keyFile).Skip(3), algorithm.Key)
    End Sub

    <Fact>
    Public Sub NothingIsEncryptedUnderARandomKeyWhenTheKeyCannotBeSet()
        Dim folder = NewFolder()
        File.WriteAllText(folder & "in.txt", "abc")
        ' A 61-byte key file (array upper bound 60) is used; EncryptFile must throw before
        ' creating out.bin.
        File.WriteAllBytes(folder & "bad.key", New Byte(60) {})
        clsSymmetricEncr.AlgorithmName = "RIJNDAEL"
        clsSymmetricEncr.ProtectKey = False
        Assert.Throws(Of Security.Cryptography.CryptographicException)(Sub() clsSymmetricEncr.EncryptFile(folder & "in.txt", folder & "out.bin", folder & "bad.key"))
        Assert.False(File.Exists(folder & "out.bin"))

        ' With the salt set to "short", EncryptString2 must throw ArgumentException for 16 bytes
        ' of data and a one-character password.
        clsSymmetricEncr.gSalt = "short"
        Dim password As New Security.SecureString
        password.AppendChar("p"c)
        Dim data As New MemoryStream
        data.Write(New Byte(15) {}, 0, 16)
        Assert.Throws(Of ArgumentException)(Sub() clsSymmetricEncr.EncryptString2(data, Nothing, password))
    End Sub
End Class
