Imports System.Text
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography

''' <summary>
''' Shared-only helper whose private constructor blocks instances. Every method reads
''' AlgorithmName, ProtectKey and gSalt, so set them first and keep them the same between
''' encrypting and decrypting.
''' </summary>
Friend Class clsSymmetricEncr
    Private Sub New()

    End Sub
    ''' <summary>
    ''' Passed to SymmetricAlgorithm.Create, which returns Nothing for a name it does not know,
    ''' so each method then fails on its first use of the algorithm.
    ''' </summary>
    Friend Shared Property AlgorithmName As String
    ''' <summary>
    ''' When True, key and salt files hold DPAPI LocalMachine blobs. Those can be unprotected
    ''' only on the machine that wrote them, by any account on it.
    ''' </summary>
    Friend Shared Property ProtectKey As Boolean

    ''' <summary>
    ''' Attribute Name : gSalt
    ''' Attribute Type : String
    ''' Attribute Access : Private 
    ''' Attribute Description : Security Group salt value compartido por un grupo
    '''                          de programas.         
    ''' </summary>
    ''' <remarks>Esta propiedad será cargada desde alguna configuración.</remarks>
    Friend Shared Property gSalt() As String

    ''' <summary>
    ''' Class Method : ReadSalt
    ''' Method Overload : Public 
    ''' Method Parameter : TargetFile=Archivo de entrada con la salt
    ''' </summary>
    ''' <param name="targetfile">Archivo de entrada con la salt</param>
    ''' <remarks>Esta función lee un archivo con una salt y la carga en gSalt.</remarks>
    Friend Shared Sub ReadSalt(ByVal targetfile As String)
        Dim ProtectedSaltKey() As Byte
        Using FileHandle As New IO.FileStream(targetfile, FileMode.Open)
            ' The upper bound is Length - 1, so the array holds exactly the file length. An
            ' empty file gives an empty array, and files over 2 GB overflow CInt.
            ReDim ProtectedSaltKey(CInt(FileHandle.Length - 1))
            FileHandle.Read(ProtectedSaltKey, 0, CInt(FileHandle.Length))
        End Using

        If ProtectKey Then
            ' Throws CryptographicException if the file was written on another machine or was
            ' never protected.
            ProtectedSaltKey = ProtectedData.Unprotect(ProtectedSaltKey, Nothing, DataProtectionScope.LocalMachine)
            ' gSalt holds the Base64 text, and later key derivation salts with its ASCII
            ' characters, not the raw bytes. For example, 16 bytes become 24 characters.
            gSalt = Convert.ToBase64String(ProtectedSaltKey)
        Else
            gSalt = Convert.ToBase64String(ProtectedSaltKey)
        End If
    End Sub

    ''' <summary>
    ''' Class Method : GenerateSalt
    ''' Method Overload : Public 
    ''' Method Parameter : Size=Largo del byte blob para la salt
    ''' </summary>
    ''' <param name="Size">Largo del byte blob para la salt</param>
    ''' <remarks>Esta función genera una salt string en gSalt.</remarks>
    Friend Shared Sub GenerateSalt(ByVal Size As Integer)
        ' VB declares the upper bound, so Size - 1 gives Size random bytes, e.g. 16 bytes encode to
        ' 24 Base64 characters.
        Dim saltBytes(Size - 1) As Byte
        Dim random As New RNGCryptoServiceProvider()
        Call random.GetBytes(saltBytes)
        gSalt = System.Convert.ToBase64String(saltBytes)
    End Sub


    ''' <summary>
    ''' Class Method : GenerateKey
    ''' Method Overload : Public 
    ''' Method Parameter : Targetfile=Archivo de salida para la llave, KeyMetaData=Datos de la llave a grabar
    ''' </summary>
    ''' <param name="targetfile">Archivo de salida para la llave</param>
    ''' <param name="keyMetaData">Datos de la llave a grabar</param>
    ''' <remarks>Esta función genera un archivo con una llave.</remarks>
    Friend Shared Sub GenerateKey(ByVal targetfile As String, Optional ByVal keyMetaData As String = Nothing)
        ' Create makes a fresh random key. For AES or Rijndael its default length is 32 bytes.
        Dim algorithm As SymmetricAlgorithm = SymmetricAlgorithm.Create(AlgorithmName)
        Dim Key() As Byte
        algorithm.GenerateKey()

        Key = algorithm.Key
        If ProtectKey Then Key = ProtectedData.Protect(Key, Nothing, DataProtectionScope.LocalMachine)

        ' File layout is the UTF-8 metadata bytes first, then the key or its DPAPI blob.
        ' ReadKey, ReadKeyOwner and changeKeyProtection all split on this order.
        If keyMetaData IsNot Nothing Then
            Dim metadataBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(keyMetaData)
            Dim KeyBytes(Key.Length - 1) As Byte
            System.Buffer.BlockCopy(Key, 0, KeyBytes, 0, Key.Length)
            Dim totalLength As Integer = KeyBytes.Length + metadataBytes.Length
            ReDim Key(totalLength - 1)
            ' For example, metadata "ABC" (3 bytes) with a 32-byte key gives a 35-byte file
            ' with the key at offset 3.
            System.Buffer.BlockCopy(metadataBytes, 0, Key, 0, metadataBytes.Length)
            System.Buffer.BlockCopy(KeyBytes, 0, Key, metadataBytes.Length, KeyBytes.Length)
            Array.Clear(metadataBytes, 0, metadataBytes.Length)
            Array.Clear(KeyBytes, 0, KeyBytes.Length)
            metadataBytes = Nothing
            KeyBytes = Nothing
        End If

        Dim FileHandle As System.IO.FileStream = Nothing
        Try
            ' FileMode.Create replaces an existing key file, and data encrypted under the old
            ' key can no longer be read with it.
            FileHandle = New IO.FileStream(targetfile, FileMode.Create)
            FileHandle.Write(Key, 0, Key.Length)
            FileHandle.Close()
            FileHandle = Nothing
        Finally
            If Not (FileHandle Is Nothing) Then FileHandle.Dispose()
        End Try
        Array.Clear(Key, 0, Key.Length)
        Key = Nothing

    End Sub

    ''' <summary>
    ''' Class Method : ReadKey
    ''' Method Overload : Public 
    ''' Method Parameter : Algorithm=Algoritmo a ser usado, keyfile=Archivo de la llave
    ''' </summary>
    ''' <param name="algorithm">Algoritmo a ser usado</param>
    ''' <param name="keyfile">Archivo que contiene la llave</param>
    ''' <remarks>Esta función lee un archivo con una llave y genera la llave para el algoritmo</remarks>
    Friend Shared Function ReadKey(ByVal algorithm As SymmetricAlgorithm, ByVal keyfile As String, Optional ByVal keyMetaDataSize As Integer = 0) As String

        ' Returns the metadata text, or Nothing when keyMetaDataSize is 0. Throws
        ' CryptographicException when the key could not be set.
        Dim keyMetaData As String = Nothing

        Dim oKeyFileHandle As System.IO.FileStream = Nothing
        Dim protectedKey() As Byte

        'read in the protected key
        Try
            oKeyFileHandle = New IO.FileStream(keyfile, FileMode.Open)
            ReDim protectedKey(CInt(oKeyFileHandle.Length - 1))
            oKeyFileHandle.Read(protectedKey, 0, CInt(oKeyFileHandle.Length))
            oKeyFileHandle.Close()
            oKeyFileHandle = Nothing
        Finally
            If Not (oKeyFileHandle Is Nothing) Then oKeyFileHandle.Dispose()
        End Try

        If keyMetaDataSize > 0 Then
            ' For example, keyMetaDataSize 3 on a 35-byte file yields 3 metadata bytes and a
            ' 32-byte key.
            Dim metadata() As Byte = protectedKey.Take(keyMetaDataSize).ToArray
            protectedKey = protectedKey.Skip(keyMetaDataSize).Take(protectedKey.Length - keyMetaDataSize).ToArray
            keyMetaData = System.Text.Encoding.UTF8.GetString(metadata)
            Array.Clear(metadata, 0, metadata.Length)
            metadata = Nothing
        End If

        'Use SHA256Managed if the key length is not one of the known sizes
        If protectedKey.Length <> 32 And protectedKey.Length <> 61 And protectedKey.Length <> 207 And protectedKey.Length <> 291 Then
            Dim sha As New SHA256Managed()
            ' The size test covers the key alone, after the metadata split above. Any other size
            ' is replaced by its 32-byte digest.
            protectedKey = sha.ComputeHash(protectedKey)
        End If

        'set the algorithm key
        Try
            If ProtectKey Then
                ' Unprotect and the Key setter both throw on a foreign blob or an unsupported
                ' key size. Either way the algorithm keeps its random key, so no caller may go on.
                algorithm.Key = ProtectedData.Unprotect(protectedKey, Nothing, DataProtectionScope.LocalMachine)
            Else
                algorithm.Key = protectedKey
            End If
        Catch ex As Exception
            Array.Clear(protectedKey, 0, protectedKey.Length)
            Throw New CryptographicException("Error reading key file.")
        End Try
        Array.Clear(protectedKey, 0, protectedKey.Length)
        protectedKey = Nothing

        Return keyMetaData
    End Function

    ''' <summary>
    ''' Class Method : EncryptFile
    ''' Method Overload : Public 
    ''' Method Parameter : InFile=Archivo de entrada, Outfile=Archivo de salida, keyfile=Archivo de la llave, password=Palabra de paso (opcional)
    ''' </summary>
    ''' <param name="inFile">Archivo de entrada</param>
    ''' <param name="outFile">Archivo de salida</param>
    ''' <param name="keyfile">Archivo que contiene la llave</param>
    ''' <param name="password">Palabra de paso</param>
    ''' <remarks>Esta función lee un archivo y lo encripta, si la password es opcional, esta se toma de la llave</remarks>
    Friend Shared Sub EncryptFile(ByVal inFile As String, ByVal outFile As String, Optional keyfile As String = Nothing, Optional password As String = Nothing)
        Dim data() As Byte = Nothing
        Dim fileHandle As System.IO.FileStream = Nothing


        Try
            ' The whole input is held in memory, so files over 2 GB overflow CInt.
            fileHandle = New IO.FileStream(inFile, FileMode.Open)
            ReDim data(CInt(fileHandle.Length - 1))
            fileHandle.Read(data, 0, data.Length)
            fileHandle.Close()
            fileHandle = Nothing
        Finally
            If Not (fileHandle Is Nothing) Then fileHandle.Dispose()
        End Try

        'Crear Simetrico Algoritmo, generar IV e el KeyStream
        Dim algorithm As SymmetricAlgorithm = SymmetricAlgorithm.Create(AlgorithmName)
        ' Only the exact text "RIJNDAEL" gets 256-bit blocks and a 32-byte IV. Every other
        ' name keeps its default block size, and the decrypting side must match.
        Select Case AlgorithmName
            Case "RIJNDAEL"
                algorithm.BlockSize = 256
            Case Else

        End Select
        ' VB compares a string with Nothing as an empty string, so an empty keyfile also
        ' selects the password path.
        If keyfile <> Nothing Then
            ReadKey(algorithm, keyfile, 0)
        Else
            ' PBKDF2 with the default 1000 SHA-1 iterations. gSalt must not be Nothing and
            ' needs at least 8 ASCII characters. The 32-byte key suits AES or Rijndael only.
            Dim pdb As New Rfc2898DeriveBytes(password, System.Text.Encoding.ASCII.GetBytes(gSalt))
            'Crear Simetrico Algoritmo y generar un vector inical y un Key Stream
            algorithm.Key = pdb.GetBytes(32)
        End If

        Try
            'crear el crypto stream
            Dim crpStream As New MemoryStream()
            ' A fresh IV per call is written ahead of the ciphertext. Output is IV plus input
            ' padded to the next whole block, e.g. 100 bytes under AES become 16 + 112 = 128.
            algorithm.GenerateIV()
            crpStream.Write(algorithm.IV, 0, algorithm.IV.Length)

            'setear el transform descriptor y el crypto stream
            Dim crpTransform As New CryptoStream(crpStream, algorithm.CreateEncryptor(), CryptoStreamMode.Write)

            'pasar el stream hacia el stream cifrador 
            crpTransform.Write(data, 0, data.Length)
            'necesario para cerrar el stream completo
            crpTransform.FlushFinalBlock()

            'Write the contents of the memory stream out to a file.
            fileHandle = Nothing
            Try
                ' Replaces any existing output file.
                fileHandle = New IO.FileStream(outFile, System.IO.FileMode.Create)
                crpStream.WriteTo(fileHandle)
                fileHandle.Close()
                fileHandle = Nothing
            Finally
                If Not (fileHandle Is Nothing) Then fileHandle.Dispose()
            End Try
        Catch ex As Exception
            ' Every failure, including read errors on the output file, surfaces as this one
            ' exception type without the original error.
            Throw New CryptographicException("Error encrypting file.")
        End Try
    End Sub

    ''' <summary>
    ''' Class Method : EncryptString(data As String, Optional keyfile As String = Nothing, Optional password As String = Nothing) As Byte()
    ''' Method Overload : Public 
    ''' Method Parameter : data=El string a encriptar, keyfile=Archivo de la llave, password=Palabra de paso (opcional)
    ''' </summary>
    ''' <param name="data">El string a encriptar</param>
    ''' <param name="keyfile">Archivo que contiene la llave</param>
    ''' <param name="password">Palabra de paso</param>
    ''' <remarks>Esta función encripta un string, si la password es opcional, esta se toma de la llave</remarks>
    Friend Shared Function EncryptString(ByVal data As String, Optional ByVal keyfile As String = Nothing, Optional password As String = Nothing) As Byte()
        ' Nothing input encodes to no bytes and yields IV plus one padding block, e.g. 32
        ' bytes under AES.
        Dim cleartextBytes() As Byte = System.Text.Encoding.UTF8.GetBytes(data)

        'Crear Simetrico Algoritmo y generar un vector inical y un Key Stream
        Dim algorithm As SymmetricAlgorithm = SymmetricAlgorithm.Create(AlgorithmName)
        Select Case AlgorithmName
            Case "RIJNDAEL"
                algorithm.BlockSize = 256
            Case Else
        End Select
        If keyfile <> Nothing Then
            ReadKey(algorithm, keyfile, 0)
        Else
            Dim pdb As New Rfc2898DeriveBytes(password, System.Text.Encoding.ASCII.GetBytes(gSalt))
            algorithm.Key = pdb.GetBytes(32)
        End If

        'crear el crypto stream
        Dim cs As New MemoryStream()
        algorithm.GenerateIV()
        cs.Write(algorithm.IV, 0, algorithm.IV.Length)
        'setear el transform descriptor y el crypto stream
        Dim csEncrypt As CryptoStream = New CryptoStream(cs, algorithm.CreateEncryptor(), CryptoStreamMode.Write)
        'pasar el stream hacia el stream cifrador y obtener el texto cifrado 
        csEncrypt.Write(cleartextBytes, 0, cleartextBytes.Length)
        'necesario para cerrar el stream completo
        csEncrypt.FlushFinalBlock()

        ' The IV-first format matches what DecyrptString and DecyrptString2 expect.
        Return cs.ToArray()
    End Function


    ''' <summary>
    ''' Class Method : Decrypt
    ''' Method Overload : Public 
    ''' Method Parameter : inFile=Archivo de entrada, Outfile=Archivo de salida, keyfile=Archivo de la llave, Password=Palabra de paso (opcional)
    ''' </summary>
    ''' <param name="inFile">Archivo de entrada</param>
    ''' <param name="outFile">Archivo de salida</param>
    ''' <param name="keyfile">Archivo que contiene la llave</param>
    ''' <param name="password">Palabra de paso</param>
    ''' <remarks>Esta función lee un archivo y lo desencripta, si la password es opcional, esta se toma de la llave</remarks>
    Friend Shared Sub DecyrptFile(ByVal inFile As String, ByVal outFile As String, Optional ByVal keyfile As String = Nothing, Optional ByVal password As String = Nothing)
        Dim sourceBytes() As Byte = Nothing
        Dim fileHandle As System.IO.FileStream = Nothing
        Try
            fileHandle = New IO.FileStream(inFile, FileMode.Open)
            ReDim sourceBytes(CInt(fileHandle.Length - 1))
            fileHandle.Read(sourceBytes, 0, sourceBytes.Length)
            fileHandle.Close()
            fileHandle = Nothing
        Finally
            If Not (fileHandle Is Nothing) Then fileHandle.Dispose()
        End Try

        'Crear Simetrico Algoritmo y generar un vector inicial y un Key Stream
        Dim algorithm As SymmetricAlgorithm = SymmetricAlgorithm.Create(AlgorithmName)
        Select Case AlgorithmName
            Case "RIJNDAEL"
                algorithm.BlockSize = 256
            Case Else

        End Select
        If keyfile <> Nothing Then
            ReadKey(algorithm, keyfile, 0)
        Else
            Dim pdb As New Rfc2898DeriveBytes(password, System.Text.Encoding.ASCII.GetBytes(gSalt))
            algorithm.Key = pdb.GetBytes(32)
        End If

        Try
            Dim MemoryStream As New MemoryStream()
            Dim Pos As Integer = 0

            Dim IV(algorithm.IV.Length - 1) As Byte
            ' Input shorter than the IV makes Array.Copy throw, which the Catch below rewraps.
            Array.Copy(sourceBytes, IV, IV.Length)
            algorithm.IV = IV
            Pos += algorithm.IV.Length

            Dim crpTransform As New CryptoStream(MemoryStream, algorithm.CreateDecryptor(), CryptoStreamMode.Write)
            ' A wrong key, IV or block size shows up as a padding error here or at
            ' FlushFinalBlock.
            crpTransform.Write(sourceBytes, Pos, sourceBytes.Length - Pos)
            crpTransform.FlushFinalBlock()

            fileHandle = Nothing
            Try
                fileHandle = New IO.FileStream(outFile, System.IO.FileMode.Create)
                MemoryStream.WriteTo(fileHandle)
                fileHandle.Close()
                fileHandle = Nothing
            Finally
                If Not (fileHandle Is Nothing) Then fileHandle.Dispose()
            End Try
        Catch ex As Exception
            Throw New CryptographicException("Error encrypting file.")
        End Try
    End Sub

    ''' <summary>
    ''' Class Method : DecyptString
    ''' Method Overload : Public 
    ''' Method Parameter : inStr=String de entrada, keyfile=Archivo de la llave, Password=Palabra de paso (opcional)
    ''' </summary>
    ''' <param name="data">String de entrada desencriptado</param>
    ''' <param name="keyfile">Archivo que contiene la llave</param>
    ''' <param name="password">Palabra de paso</param>
    ''' <remarks>Esta función desencripta un string, si la password es opcional, esta se toma de la llave</remarks>
    Friend Shared Function DecyrptString(ByVal data() As Byte, Optional ByVal keyfile As String = Nothing, Optional ByVal password As String = Nothing, Optional ByVal saltFile As String = Nothing) As String
        'Create the algorithm.
        Dim algorithm As SymmetricAlgorithm = SymmetricAlgorithm.Create(AlgorithmName)
        Select Case AlgorithmName
            Case "RIJNDAEL"
                algorithm.BlockSize = 256
            Case Else
        End Select

        'Set up the algorithm.
        If keyfile <> Nothing Then
            ReadKey(algorithm, keyfile, 0)
        Else
            Dim pdb As New Rfc2898DeriveBytes(password, System.Text.Encoding.ASCII.GetBytes(gSalt))
            algorithm.Key = pdb.GetBytes(32)
        End If


        Dim MemoryStream As New MemoryStream()
        Dim Pos As Integer = 0
        Dim IV(algorithm.IV.Length - 1) As Byte

        ' The first IV-length bytes are the IV written by the encrypt methods. Shorter input
        ' throws.
        Array.Copy(data, IV, IV.Length)
        algorithm.IV = IV
        Pos += algorithm.IV.Length

        Dim crpTransform As New CryptoStream(MemoryStream, algorithm.CreateDecryptor(), CryptoStreamMode.Write)
        crpTransform.Write(data, Pos, data.Length - Pos)
        ' Throws CryptographicException on a wrong key or damaged data, and this method does
        ' not catch it.
        crpTransform.FlushFinalBlock()
        ' Decodes as UTF-8, matching EncryptString.
        Return System.Text.Encoding.UTF8.GetString(MemoryStream.ToArray)
    End Function


    ''' <summary>
    ''' Class Method : DecyrptString2
    ''' Method Overload : Public 
    ''' Method Parameter : data=String de entrada, keyfile=Archivo de la llave, password=Palabra de paso (opcional), keyFileMetaSize=Tamaño de la data de la llave (Metadata de la llave)
    ''' </summary>
    ''' <param name="data">String de entrada desencriptado</param>
    ''' <returns>Memory stream cifrado protegido</returns>
    ''' <remarks>la password es opcional, esta se toma de la llave</remarks>
    Friend Shared Function DecyrptString2(ByVal data() As Byte, Optional ByVal keyfile As String = Nothing, Optional ByVal password As SecureString = Nothing, Optional ByVal saltFile As String = Nothing, Optional ByVal keyFileMetaSize As Integer = 0) As MemoryStream
        'Create the algorithm.
        Dim algorithm As SymmetricAlgorithm = SymmetricAlgorithm.Create(AlgorithmName)
        Select Case AlgorithmName
            Case "RIJNDAEL"
                algorithm.BlockSize = 256
            Case Else
        End Select

        'Set up the algorithm.
        If keyfile <> Nothing Then
            ReadKey(algorithm, keyfile, keyFileMetaSize)
        Else

            ' password must not be Nothing on this path, or SecureStringToBSTR throws before
            ' the Try.
            Dim phrase As IntPtr = System.Runtime.InteropServices.Marshal.SecureStringToBSTR(password)
            Try
                Dim pdb As New Rfc2898DeriveBytes(Marshal.PtrToStringBSTR(phrase), System.Text.Encoding.ASCII.GetBytes(gSalt))
                algorithm.Key = pdb.GetBytes(32)
                ' ZeroFreeBSTR in Finally zeroes and frees the unmanaged copy even when
                ' derivation throws.
                pdb.Reset()
            Catch ex As Exception
                Throw
            Finally
                ' clean up references to the passphrase
                System.Runtime.InteropServices.Marshal.ZeroFreeBSTR(phrase)
            End Try
        End If


        Dim MemoryStream As New MemoryStream()
        Dim Pos As Integer = 0
        Dim IV(algorithm.IV.Length - 1) As Byte

        Array.Copy(data, IV, IV.Length)
        algorithm.IV = IV
        Pos += algorithm.IV.Length

        Dim crpTransform As New CryptoStream(MemoryStream, algorithm.CreateDecryptor(), CryptoStreamMode.Write)
        crpTransform.Write(data, Pos, data.Length - Pos)
        crpTransform.FlushFinalBlock()
        ' The plaintext stays in MemoryStream after the CryptoStream is disposed, and the
        ' array below is read from it.
        crpTransform.Dispose()

        ' optional: protect data
        Dim encryptedRgb = MemoryStream.GetBuffer()
        ' Scrambles the stream's backing array in place, whose length is the capacity, not
        ' Length. ProtectedMemory requires a multiple of 16 bytes, and only the same logon
        ' session can reverse it.
        Call ProtectedMemory.Protect(encryptedRgb, MemoryProtectionScope.SameLogon)

        ' The returned stream keeps its Length but holds scrambled bytes. EncryptString2
        ' unprotects them before use.
        Return MemoryStream
    End Function

    ''' <summary>
    ''' Class Method : EncyrptString2
    ''' Method Overload : Public 
    ''' Method Parameter : data=String de entrada, keyfile=Archivo de la llave, password=Palabra de paso (opcional), keyFileMetaSize=Tamaño de la data de la llave (Metadata de la llave)
    ''' </summary>
    ''' <param name="data">String de entrada desencriptado</param>
    ''' <returns>Memory stream cifrado y protegido</returns>
    ''' <remarks>la password es opcional, esta se toma de la llave</remarks>
    Friend Shared Function EncryptString2(ByVal data As MemoryStream, Optional ByVal keyfile As String = Nothing, Optional ByVal password As SecureString = Nothing, Optional ByVal keyFileMetaSize As Integer = 0) As Byte()
        'Create the algorithm.
        Dim algorithm As SymmetricAlgorithm = SymmetricAlgorithm.Create(AlgorithmName)
        Select Case AlgorithmName
            Case "RIJNDAEL"
                algorithm.BlockSize = 256
            Case Else
        End Select

        'Set up the algorithm.
        If keyfile <> Nothing Then
            ReadKey(algorithm, keyfile, keyFileMetaSize)
        Else
            ' As in DecyrptString2, password must not be Nothing here.
            Dim phrase As IntPtr = System.Runtime.InteropServices.Marshal.SecureStringToBSTR(password)
            Try

                Dim pdb As New Rfc2898DeriveBytes(Marshal.PtrToStringBSTR(phrase), System.Text.Encoding.ASCII.GetBytes(gSalt))
                algorithm.Key = pdb.GetBytes(32)
                pdb.Reset()
            Catch ex As Exception
                Throw
            Finally
                ' clean up references to the passphrase
                System.Runtime.InteropServices.Marshal.ZeroFreeBSTR(phrase)
            End Try

        End If

        'crear el crypto stream
        Dim cs As New MemoryStream()
        'Generar IV
        algorithm.GenerateIV()
        cs.Write(algorithm.IV, 0, algorithm.IV.Length)
        'setear el transform descriptor y el crypto stream
        Dim csEncrypt As CryptoStream = New CryptoStream(cs, algorithm.CreateEncryptor(), CryptoStreamMode.Write)

        ' unprotect data
        Dim encryptedRgb = data.GetBuffer()
        ' Must run before ToArray, or the scrambled bytes would be encrypted. This expects a
        ' stream produced by DecyrptString2.
        Call ProtectedMemory.Unprotect(encryptedRgb, MemoryProtectionScope.SameLogon)

        'pasar el stream hacia el stream cifrador y obtener el texto cifrado 
        csEncrypt.Write(data.ToArray(), 0, data.ToArray().Length)
        data.Flush()
        ' The caller's stream is consumed and cannot be reused.
        data.Dispose()

        'necesario para cerrar el stream completo
        csEncrypt.FlushFinalBlock()
        csEncrypt.Close()
        ' Clear releases the algorithm's key and IV once the ciphertext is complete.
        algorithm.Clear()
        Return cs.ToArray()
    End Function


    ''' <summary>
    ''' Reads only the metadata prefix and returns "metadata:filesize", e.g. "ABC:35". Size 0
    ''' returns ":" followed by the size.
    ''' </summary>
    Friend Shared Function ReadKeyOwner(ByVal keyfile As String, Optional ByVal keyMetaDataSize As Integer = 0) As String
        Dim oKeyFileHandle As System.IO.FileStream = Nothing
        Dim protectedKey() As Byte
        Dim keyfileSize As Integer = 0

        'read in the protected key
        Try
            oKeyFileHandle = New IO.FileStream(keyfile, FileMode.Open)
            keyfileSize = CInt(oKeyFileHandle.Length)
            ' keyMetaDataSize 0 gives an empty array, and a negative value throws.
            ReDim protectedKey(0 To keyMetaDataSize - 1)
            oKeyFileHandle.Read(protectedKey, 0, keyMetaDataSize)
            oKeyFileHandle.Close()
            oKeyFileHandle = Nothing
        Finally
            If Not (oKeyFileHandle Is Nothing) Then oKeyFileHandle.Dispose()
        End Try
        Return System.Text.Encoding.UTF8.GetString(protectedKey) & ":" & keyfileSize
    End Function

    ''' <summary>
    ''' Rewrites the key file with DPAPI LocalMachine protection added (True) or removed
    ''' (False). The metadata prefix is kept unchanged.
    ''' </summary>
    Friend Shared Sub changeKeyProtection(ByVal bprotectKey As Boolean, ByVal keyfile As String, Optional ByVal keyMetaData As String = Nothing)
        Dim keyData As Byte()
        Dim oKeyFileHandle As System.IO.FileStream = Nothing
        'read in the protected key
        Try
            oKeyFileHandle = New System.IO.FileStream(keyfile, FileMode.Open)
            ReDim keyData(CType(oKeyFileHandle.Length - 1, Integer))
            oKeyFileHandle.Read(keyData, 0, CInt(oKeyFileHandle.Length))
            oKeyFileHandle.Close()
            oKeyFileHandle = Nothing
        Finally
            If Not (oKeyFileHandle Is Nothing) Then oKeyFileHandle.Dispose()
        End Try

        ' The prefix is the UTF-8 byte count of keyMetaData, as GenerateKey wrote it.
        Dim metadataLength As Integer = If(keyMetaData Is Nothing, 0, System.Text.Encoding.UTF8.GetByteCount(keyMetaData))
        If keyMetaData IsNot Nothing Then
            Dim metadata() As Byte = keyData.Take(metadataLength).ToArray
            keyData = keyData.Skip(metadataLength).Take(keyData.Length - metadataLength).ToArray
            Dim metadataBytes() As Byte

            If bprotectKey Then
                Try
                    keyData = ProtectedData.Protect(keyData, Nothing, DataProtectionScope.LocalMachine)
                    metadataBytes = System.Text.Encoding.UTF8.GetBytes(keyMetaData)
                Catch ex As Exception
                    ' On a DPAPI failure the exception propagates and the file stays as it was.
                    Throw
                End Try
            Else
                Try
                    keyData = ProtectedData.Unprotect(keyData, Nothing, DataProtectionScope.LocalMachine)
                    metadataBytes = System.Text.Encoding.UTF8.GetBytes(keyMetaData)
                Catch ex As Exception
                    Throw
                End Try
            End If

            Dim KeyBytes(keyData.Length - 1) As Byte
            System.Buffer.BlockCopy(keyData, 0, KeyBytes, 0, keyData.Length)
            Dim totalLength As Integer = KeyBytes.Length + metadataBytes.Length
            ReDim keyData(totalLength - 1)
            System.Buffer.BlockCopy(metadataBytes, 0, keyData, 0, metadataBytes.Length)
            System.Buffer.BlockCopy(KeyBytes, 0, keyData, metadataBytes.Length, KeyBytes.Length)
            Array.Clear(metadataBytes, 0, metadataBytes.Length)
            Array.Clear(KeyBytes, 0, KeyBytes.Length)
            metadataBytes = Nothing
            KeyBytes = Nothing
        Else
            If bprotectKey Then
                keyData = ProtectedData.Protect(keyData, Nothing, DataProtectionScope.LocalMachine)
            Else
                keyData = ProtectedData.Unprotect(keyData, Nothing, DataProtectionScope.LocalMachine)
            End If
        End If

        ' The check runs before the file is reopened, so an unexpected size leaves the
        ' original file untouched. With metadata, the size is that of the key after the prefix.
        Dim keyLength As Integer = keyData.Length - metadataLength
        If keyLength <> 32 And keyLength <> 61 And keyLength <> 207 And keyLength <> 291 Then Throw New ApplicationException("KEYLENGTH: " & keyLength)

        oKeyFileHandle = Nothing
        Try
            ' FileMode.Create truncates the file before writing the new contents.
            oKeyFileHandle = New IO.FileStream(keyfile, FileMode.Create)
            oKeyFileHandle.Write(keyData, 0, keyData.Length)
            oKeyFileHandle.Close()
            oKeyFileHandle = Nothing
        Finally
            If Not (oKeyFileHandle Is Nothing) Then oKeyFileHandle.Dispose()
        End Try

    End Sub

End Class
