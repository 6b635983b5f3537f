Imports System.Security.Cryptography
Imports System.Text
Imports System.Security
Imports System.Security.Permissions
Imports System.IO
Imports System.Xml

Namespace Ralnorix.MachineLicense40
''' <summary>
''' Shared Rijndael and SHA helpers. The byte and XML entry points create a RijndaelManaged and pass
''' it to a matching WithAlgorithm method, which sets a 256-bit key and a 128-bit block and runs the
''' transform. The entry point then clears the algorithm object.
''' </summary>
Friend Class LicenseCrypto
    ''' <summary>
    ''' Builds the 16-byte IV for calls without a salt, the length RijndaelManaged requires for the
    ''' 128-bit block set below. The trust flags start False, so the hashing code takes its normal
    ''' path.
    ''' </summary>
    Shared Sub New()
        Dim kguid As Byte() = New Byte(15) {}
        kguid(0) = 0
        kguid(1) = 0
        kguid(2) = 0
        kguid(3) = 0
        kguid(4) = 0
        kguid(5) = 0
        kguid(6) = 0
        kguid(7) = 0
        kguid(8) = 0
        kguid(9) = 0
        kguid(10) = 0
        kguid(11) = 0
        kguid(12) = 0
        kguid(13) = 0
        kguid(14) = 0
        kguid(15) = 0
        IV = kguid

        _isPartialTrust = False
        _isMediumTrust = False
        _isClientTrust = False
    End Sub

    ''' <summary>
    ''' Used when slt is Nothing, and by the XML and key-generation methods in every case.
    ''' </summary>
    Private Shared IV As Byte()
    Private Shared _isPartialTrust As Boolean
    Private Shared _isMediumTrust As Boolean
    Private Shared _isClientTrust As Boolean

    ''' <summary>
    ''' Fixed at False, so the entry points below go through RijndaelManaged, SHA1Managed and
    ''' SHA256Managed.
    ''' </summary>
    Public Shared ReadOnly Property PreferManaged() As Boolean
        Get
            Return False
        End Get
    End Property


    ''' <summary>
    ''' pw must be a 32-byte key and slt, if given, a 16-byte IV; otherwise setting them throws
    ''' CryptographicException. alg.Clear in Finally runs whether decryption succeeds or throws.
    ''' </summary>
    Friend Shared Function DecryptBytes(indata As Byte(), pw As Byte(), Optional slt As Byte() = Nothing) As Byte()
        If PreferManaged Then
            Return DecryptBytesManaged(indata, pw, slt)
        End If

        Dim alg As RijndaelManaged = Nothing
        Try
            alg = New RijndaelManaged()
            Return DecryptWithAlgorithm(alg, indata, pw, slt)
        Catch generatedExceptionName As Exception
            Throw generatedExceptionName
        Finally
            If alg IsNot Nothing Then alg.Clear()
        End Try
    End Function

    <SecuritySafeCritical>
    Friend Shared Function DecryptBytesManaged(indata As Byte(), pw As Byte(), Optional slt As Byte() = Nothing) As Byte()
        Return Nothing
    End Function

    Friend Shared Function DecryptWithAlgorithm(alg As SymmetricAlgorithm, indata As Byte(), pw As Byte(), Optional slt As Byte() = Nothing) As Byte()
        Dim encryptor As ICryptoTransform = Nothing
        Try
            ' KeySize and BlockSize go first because setting either drops the current key or IV;
            ' Key and IV assigned afterwards are kept. The default CBC mode with PKCS7 padding
            ' stays, so input must be whole 16-byte blocks made with the same key and IV.
            alg.KeySize = 256
            alg.BlockSize = 128
            alg.FeedbackSize = 128

            alg.Key = pw
            If slt Is Nothing Then
                alg.IV = IV
            Else
                alg.IV = slt
            End If

            encryptor = alg.CreateDecryptor()

            Dim msDecrypt As New MemoryStream(indata)
            Dim databuffer As Integer = indata.Length
            Dim csDecrypt As New CryptoStream(msDecrypt, encryptor, CryptoStreamMode.Read)
            Dim cached As New MemoryStream()

            ' Input longer than one block first asks for all but the last 16 bytes in one read.
            ' For example, 48 bytes of input give databuffer 32 and a 33-byte buffer (New Byte(n)
            ' has n+1 elements), and 32 bytes are written to cached. Input of 16 bytes or fewer
            ' goes wholly through the loop below.
            If databuffer > alg.BlockSize \ 8 Then
                databuffer -= alg.BlockSize \ 8
                Dim bulktransfer As Byte() = New Byte(databuffer) {}

                csDecrypt.Read(bulktransfer, 0, databuffer)
                cached.Write(bulktransfer, 0, databuffer)
            End If

            Dim b As Integer
            ' ReadByte returns -1 once the stream is drained. The final block arrives with its
            ' PKCS7 padding removed, so cached holds only plaintext. A wrong key or IV can surface
            ' here as a padding CryptographicException.
            Do
                b = csDecrypt.ReadByte
                If b < 0 Then Exit Do
                cached.WriteByte(Convert.ToByte(b))
            Loop

            Dim result() As Byte = cached.ToArray

            Return result

        Catch generatedExceptionName As Exception
            Throw generatedExceptionName
        Finally
            ' Only the decryptor is disposed here; the caller clears alg.
            If encryptor IsNot Nothing Then encryptor.Dispose()
        End Try
    End Function

    'XML Encrypt and decrypt


    Friend Shared Function DecryptXml(indata As Byte(), pw As Byte()) As XmlDocument
        Dim alg As RijndaelManaged = Nothing

        If PreferManaged Then Return DecryptXmlManaged(indata, pw)

        Try
            alg = New RijndaelManaged()
            Return DecryptXmlWithAlgorithm(alg, indata, pw)
        Catch generatedExceptionName As Exception
            Throw generatedExceptionName
        Finally
            If alg IsNot Nothing Then alg.Clear()
        End Try

    End Function

    Friend Shared Function DecryptXmlManaged(indata As Byte(), pw As Byte()) As XmlDocument
        Return Nothing
    End Function


    ''' <summary>
    ''' Always uses the class IV, so it pairs with EncryptXml. XmlDocument.Load reads the
    ''' CryptoStream to its end, so a wrong key shows up as a padding CryptographicException or as
    ''' an XmlException from garbled text.
    ''' </summary>
    Friend Shared Function DecryptXmlWithAlgorithm(alg As SymmetricAlgorithm, indata As Byte(), pw As Byte()) As XmlDocument

        Dim decryptor As ICryptoTransform = Nothing
        Try
            alg.KeySize = 256
            alg.BlockSize = 128
            alg.FeedbackSize = 128

            alg.Key = pw
            alg.IV = IV

            decryptor = alg.CreateDecryptor()

            Dim msDecrypt As New MemoryStream(indata)
            Dim csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
            Dim result As New XmlDocument
            result.Load(csDecrypt)

            Return result

        Catch generatedExceptionName As Exception
            Throw generatedExceptionName
        Finally
            If decryptor IsNot Nothing Then decryptor.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' pw is an output. Whatever the caller passes is replaced by a newly generated 32-byte key,
    ''' which the caller must keep to decrypt the result with DecryptXml.
    ''' </summary>
    Friend Shared Function EncryptXml(indata As XmlDocument, ByRef pw As Byte()) As Byte()

        Dim alg As RijndaelManaged = Nothing

        If PreferManaged Then Return EncryptXmlManaged(indata, pw)

        Try
            alg = New RijndaelManaged()
            Return EncryptXmlWithAlgorithm(alg, indata, pw)
        Catch generatedExceptionName As Exception
            Throw generatedExceptionName
        Finally
            If alg IsNot Nothing Then alg.Clear()
        End Try

    End Function

    <SecuritySafeCritical>
    Friend Shared Function EncryptXmlManaged(indata As XmlDocument, ByRef pw As Byte()) As Byte()
        Return Nothing
    End Function

    Friend Shared Function EncryptXmlWithAlgorithm(alg As SymmetricAlgorithm, indata As XmlDocument, ByRef pw As Byte()) As Byte()
        Dim encryptor As ICryptoTransform = Nothing
        Dim csEncrypt As CryptoStream = Nothing
        Try
            alg.KeySize = 256
            alg.BlockSize = 128
            alg.FeedbackSize = 128
            ' KeySize 256, set above before GenerateKey, makes the key 32 bytes. alg.Key hands
            ' back a copy, so the caller's pw survives alg.Clear in EncryptXml.
            alg.IV = IV

            alg.GenerateKey()
            pw = alg.Key

            encryptor = alg.CreateEncryptor()
            Dim msEncrypt As New MemoryStream()

            csEncrypt = New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)
            ' FlushFinalBlock writes the padded last block, so ToArray must follow it. Closing the
            ' CryptoStream in Finally, after ToArray, also closes msEncrypt.
            indata.Save(csEncrypt)
            csEncrypt.Flush()
            csEncrypt.FlushFinalBlock()

            Return msEncrypt.ToArray()

        Catch generatedExceptionName As Exception
            Throw generatedExceptionName
        Finally
            If csEncrypt IsNot Nothing Then csEncrypt.Close()
            If encryptor IsNot Nothing Then encryptor.Dispose()
        End Try

    End Function

    ' Symmetric encrypt and decrypt

    Friend Shared Function EncryptBytes(indata As Byte(), pw As Byte(), Optional slt As Byte() = Nothing) As Byte()
        Dim alg As RijndaelManaged = Nothing
        If PreferManaged Then Return EncryptBytesManaged(indata, pw, slt)
        Try
            alg = New RijndaelManaged()
            Return EncryptWithAlgorithm(alg, indata, pw, slt)
        Catch generatedExceptionName As Exception
            Return Nothing
        Finally
            If alg IsNot Nothing Then alg.Clear()
        End Try
    End Function

    <SecuritySafeCritical>
    Friend Shared Function EncryptBytesManaged(indata As Byte(), pw As Byte(), Optional slt As Byte() = Nothing) As Byte()
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the same settings as DecryptWithAlgorithm, so bytes encrypted with a given pw and slt
    ''' decrypt with the same pair. PKCS7 padding adds 1 to 16 bytes: 20 bytes in give 32 out, and
    ''' 32 in give 48.
    ''' </summary>
    Friend Shared Function EncryptWithAlgorithm(alg As SymmetricAlgorithm, indata As Byte(), pw As Byte(), Optional slt As Byte() = Nothing) As Byte()
        Dim encryptor As ICryptoTransform = Nothing
        Dim csEncrypt As CryptoStream = Nothing

        Try
            alg.KeySize = 256
            alg.BlockSize = 128
            alg.FeedbackSize = 128

            alg.Key = pw
            If slt Is Nothing Then
                alg.IV = IV
            Else
                alg.IV = slt
            End If

            encryptor = alg.CreateEncryptor()

            Dim msEncrypt As New MemoryStream()

            csEncrypt = New CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write)

            csEncrypt.Write(indata, 0, indata.Length)
            csEncrypt.Flush()
            csEncrypt.FlushFinalBlock()

            Return msEncrypt.ToArray()

        Catch generatedExceptionName As Exception
            Throw generatedExceptionName
        Finally
            If csEncrypt IsNot Nothing Then csEncrypt.Close()
            If encryptor IsNot Nothing Then encryptor.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a new random 32-byte key. The copy returned by alg.Key is not wiped by alg.Clear.
    ''' </summary>
    Friend Shared Function GenerateKeyBytes() As Byte()
        If PreferManaged Then
            Return GenerateKeyBytesManaged()
        End If

        Dim ret As Byte()
        Dim alg As New RijndaelManaged()
        ret = GenerateKeyWithAlgorithm(alg)
        alg.Clear()
        Return ret
    End Function

    <SecuritySafeCritical>
    Friend Shared Function GenerateKeyBytesManaged() As Byte()
        Return Nothing
    End Function

    Friend Shared Function GenerateKeyWithAlgorithm(alg As SymmetricAlgorithm) As Byte()
        alg.KeySize = 256
        alg.BlockSize = 128
        alg.FeedbackSize = 128
        alg.IV = IV
        alg.GenerateKey()
        Dim result As Byte() = alg.Key
        Return result
    End Function

    'hash computation

    Friend Shared Function HashKeyBytes(instring As String) As Byte()
        Dim result(15) As Byte

        Dim hash As Byte() = ComputeSha1(instring)
        Array.Copy(hash, 2, result, 0, 16)
        Return result
    End Function

    ''' <summary>
    ''' The string is hashed as ASCII, so each non-ASCII character becomes "?" first, and strings
    ''' that differ only in such characters hash alike. The 20-byte digest is read back from Hash
    ''' after ComputeHash.
    ''' </summary>
    Friend Shared Function ComputeSha1(instring As String) As Byte()
        If PreferManaged Then
            Return ComputeSha1Managed(instring)
        End If

        Dim s1hash As New SHA1Managed()
        Dim hashvalue As Byte() = s1hash.ComputeHash(GetStringBytes(instring))
        Dim result As Byte() = s1hash.Hash
        s1hash.Clear()
        Return result
    End Function

    ''' <summary>
    ''' With unicode True the UTF-8 bytes are hashed, otherwise the ASCII bytes, so text with
    ''' non-ASCII characters gives a different 32-byte digest under each setting. _isMediumTrust is
    ''' False from the shared constructor.
    ''' </summary>
    Friend Shared Function ComputeSha256(instring As String, Optional unicode As Boolean = False) As Byte()
        If _isMediumTrust Then
            Return ComputeSha256Fallback(instring, unicode)
        End If

        If PreferManaged Then
            Return ComputeSha256Managed(instring, unicode)
        End If

        Dim s256hash As New SHA256Managed()
        s256hash.ComputeHash(GetStringBytes(instring, unicode))
        Dim result As Byte() = s256hash.Hash
        s256hash.Clear()
        Return result
    End Function

    Friend Shared Function ComputeSha1Managed(instring As String) As Byte()
        Return Nothing
    End Function

    Friend Shared Function ComputeSha256Managed(instring As String, Optional unicode As Boolean = False) As Byte()
        Return Nothing
    End Function

    Friend Shared Function ComputeSha256Fallback(instring As String, Optional unicode As Boolean = False) As Byte()
        Return Nothing
    End Function

    ''' <summary>
    ''' The unicode flag selects UTF-8, not UTF-16. A Nothing string makes GetBytes throw
    ''' ArgumentNullException.
    ''' </summary>
    Friend Shared Function GetStringBytes(instring As String, Optional unicode As Boolean = False) As Byte()
        If unicode Then
            Return System.Text.Encoding.UTF8.GetBytes(instring)
        End If
        Return System.Text.Encoding.ASCII.GetBytes(instring)
    End Function

    ''' <summary>
    ''' Bytes above 127 decode to "?".
    ''' </summary>
    Friend Shared Function GetAsciiString(arr As Byte()) As String
        Return System.Text.Encoding.ASCII.GetString(arr)
    End Function

    Private Shared Function CreateZonePermissions() As PermissionSet
        Dim ps As New PermissionSet(PermissionState.None)
        ps.AddPermission(New SecurityPermission(SecurityPermissionFlag.SerializationFormatter))
        Return ps
    End Function


End Class

''' <summary>
''' A 32-bit unsigned value. Its constructors keep only the low 32 bits of wider or signed input,
''' and its + and - wrap modulo 2^32 instead of raising Visual Basic's overflow error.
''' </summary>
Public Structure MaskedUInt32
    Private ui As UInteger
    Public Shared ReadOnly Property umask As ULong
        Get
            Return umax
        End Get
    End Property

    ''' <summary>
    ''' Builds the mask 0xFFFFFFFF: &amp;H7FFFFFFF shifted left once gives 0xFFFFFFFE, and Or 1
    ''' gives 4294967295. The mask is kept as a Long in imask and as a ULong in umax.
    ''' </summary>
    Shared Sub New()
        imask = &H7FFFFFFF
        imask <<= 1
        imask = imask Or 1
        umax = Convert.ToUInt64(imask)
    End Sub

    Private Shared umax As ULong
    Private Shared imask As Long

    Public Sub New(u As UInteger)
        Me.ui = u
    End Sub

    ''' <summary>
    ''' For example, &amp;H100000005 keeps its low 32 bits and becomes 5, so Convert.ToUInt32 cannot
    ''' overflow.
    ''' </summary>
    Public Sub New(u As ULong)
        Me.ui = Convert.ToUInt32(u And umax)
    End Sub

    Public Sub New(u As Long)
        Me.ui = Convert.ToUInt32(u And imask)
    End Sub

    ''' <summary>
    ''' The Integer widens to Long with its sign, so -1 And imask gives 4294967295. A negative input
    ''' maps to its two's-complement bit pattern.
    ''' </summary>
    Public Sub New(u As Integer)
        Me.ui = Convert.ToUInt32(u And imask)
    End Sub

    Public Shared Operator =(a As MaskedUInt32, b As MaskedUInt32) As Boolean
        If a.ui = b.ui Then Return True
        Return False
    End Operator

    Public Shared Operator <>(a As MaskedUInt32, b As MaskedUInt32) As Boolean
        If a.ui <> b.ui Then Return True
        Return False
    End Operator

    ''' <summary>
    ''' The shift runs on the UInteger, so bits pushed past bit 31 are lost, and Visual Basic masks
    ''' the count to 0 to 31. The result converts back through the widening operator below.
    ''' </summary>
    Public Shared Operator <<(a As MaskedUInt32, b As Integer) As MaskedUInt32
        Return CType((a.ui << b), MaskedUInt32)
    End Operator


    ''' <summary>
    ''' Shifts on a UInteger are logical and fill with zeros from the left.
    ''' </summary>
    Public Shared Operator >>(a As MaskedUInt32, b As Integer) As MaskedUInt32
        Return CType((a.ui >> b), MaskedUInt32)
    End Operator

    Public Shared Widening Operator CType(a As MaskedUInt32) As UInteger
        Return a.ui
    End Operator

    Public Shared Widening Operator CType(a As UInteger) As MaskedUInt32
        Return New MaskedUInt32(a)
    End Operator

    ''' <summary>
    ''' Adding in ULong cannot overflow. The constructor then keeps the low 32 bits, so 0xFFFFFFFF +
    ''' 2 gives 1.
    ''' </summary>
    Public Shared Operator +(a As MaskedUInt32, b As MaskedUInt32) As MaskedUInt32
        Dim d As ULong = a.ui
        d += b.ui
        Return New MaskedUInt32(d)
    End Operator

    ''' <summary>
    ''' Subtracting in Long lets the difference go negative, and the Long constructor wraps it: 1 -
    ''' 2 gives 0xFFFFFFFF.
    ''' </summary>
    Public Shared Operator -(a As MaskedUInt32, b As MaskedUInt32) As MaskedUInt32
        Dim d As Long = a.ui
        d -= b.ui
        Return New MaskedUInt32(d)
    End Operator


    Public Shared Operator Xor(a As MaskedUInt32, b As MaskedUInt32) As MaskedUInt32
        Return CType(a.ui Xor b.ui, MaskedUInt32)
    End Operator

    Public Shared Operator And(a As MaskedUInt32, b As MaskedUInt32) As MaskedUInt32
        Return CType((a.ui And b.ui), MaskedUInt32)
    End Operator

    Public Shared Operator Or(a As MaskedUInt32, b As MaskedUInt32) As MaskedUInt32
        Return CType((a.ui Or b.ui), MaskedUInt32)
    End Operator


End Structure
End Namespace
