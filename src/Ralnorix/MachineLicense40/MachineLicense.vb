Option Strict On

Namespace Ralnorix.MachineLicense40
    ''' <summary>
    ''' Support for MachineLicense.
    ''' </summary>
    ''' <remarks></remarks>
    Partial Class MachineLicense

        Private _production As System.Guid
        Private _valid As Boolean

#Region "Shared stuff"

        'Digits 2-9 and letters without I and O
        Private Shared BASE31DIGITS() As Char

        ''' <summary>
        ''' Fills 32 symbols, each standing for a 5-bit value: '2'-'9' are 0-7, 'A'-'H' are 8-15,
        ''' 'J'-'N' are 16-20 and 'P'-'Z' are 21-31.
        ''' </summary>
        Shared Sub New()
            ReDim BASE31DIGITS(0 To 31)
            For i As Integer = 0 To 7
                BASE31DIGITS(i) = ChrW(50 + i)
            Next

            Dim num As Integer = 65
            For i As Integer = 8 To 15
                BASE31DIGITS(i) = ChrW(num)
                num += 1
            Next
            For i As Integer = 16 To 20
                BASE31DIGITS(i) = ChrW(num + 1)
                num += 1
            Next
            For i As Integer = 21 To 31
                BASE31DIGITS(i) = ChrW(num + 2)
                num += 1
            Next

        End Sub

#End Region

#Region "Constructors"
        ''' <summary>
        ''' Creates a new machine license with new installation, display ID and serial number
        ''' </summary>
        Sub New()
            _production = CreateUnique()
            _valid = True
        End Sub

        ''' <summary>
        ''' Creates a license object and loads it with an existing serial number
        ''' </summary>
        ''' <param name="guid"></param>
        ''' <remarks></remarks>
        Sub New(ByVal guid As Guid)
            _production = guid
            _valid = True
        End Sub

        ''' <summary>
        ''' Decodes values as printed on the machine license and stores it
        ''' </summary>
        ''' <param name="InstallationCode"></param>
        ''' <param name="SerialNumber"></param>
        ''' <remarks></remarks>
        Sub New(ByVal InstallationCode As String, ByVal SerialNumber As String)
            GetNumbers(InstallationCode, SerialNumber)
        End Sub
#End Region

#Region "Public Properties"

        ''' <summary>
        ''' Produces a lower case guid string
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property LicenseKey() As String
            Get
                If _valid Then
                    Return _production.ToString.ToLower
                Else
                    Return Nothing
                End If
            End Get
        End Property


        ''' <summary>
        ''' True if the machine license is valid
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property IsValid() As Boolean
            Get
                Return _valid
            End Get
        End Property
#End Region

#Region "Private methods and vars"

        ''' <summary>
        ''' Converts strings as printed on the disk back into numbers
        ''' </summary>
        ''' <param name="Installation"></param>
        ''' <param name="SerialNumber"></param>
        ''' <remarks>The installation code must be provided with dashes</remarks>
        Private Sub GetNumbers(ByVal Installation As String, ByVal SerialNumber As String)
            ' Cleared first so that every early return below leaves the licence invalid.
            _valid = False
            Dim str = Installation

            'Installation is '-' separated
            If str Is Nothing Then
                Return
            End If

            ' The code is 26 digits with a dash after every fifth one: 26 + 5 = 31 characters.
            If Installation.Length <> 31 Then
                Return
            End If

            Dim bits As Collections.BitArray = New Collections.BitArray(128)

            Dim b(0 To 15) As Byte
            Dim ctBits As Integer = 0
            Dim ctDigits As Integer = 0

            For i As Integer = 0 To 30
                ' After every fifth digit a dash is required. Any other character rejects the
                ' code.
                If ctDigits = 5 Then
                    If CStr(Installation.Chars(i)) <> "-" Then Return
                    ctDigits = 0
                Else
                    ' The lookup is case sensitive, so lower-case letters are rejected.
                    Dim ndx = Array.IndexOf(BASE31DIGITS, Installation.Chars(i))
                    If ndx < 0 Then Return

                    'Good digit found
                    Dim rawByte(0 To 0) As Byte
                    rawByte(0) = CByte(ndx)
                    ' BitArray takes the lowest bit of the byte first. Since ndx is at most 31,
                    ' only bits 0-4 carry data.
                    Dim tempBits As New Collections.BitArray(rawByte)

                    For tg As Integer = 0 To 4
                        bits(ctBits) = tempBits(tg)
                        ctBits += 1

                        ' 26 digits give 130 bits but only 128 are stored. The last digit's two
                        ' high bits must be zero, so it can only be '2'-'9'.
                        If ctBits = 128 Then
                            For tg2 As Integer = tg + 1 To 4
                                If tempBits(tg2) Then
                                    'More than 128 bits used
                                    Return
                                End If
                            Next
                            Exit For
                        End If
                    Next

                    ctDigits += 1
                End If

            Next

            ' Packs the bits into 16 bytes, lowest bit of each byte first.
            bits.CopyTo(b, 0)
            ProcessNumbers(b, SerialNumber)
        End Sub

        ''' <summary>
        ''' Given the actual number bytes and the press master order, decode the numbers
        ''' </summary>
        ''' <param name="b"></param>
        ''' <param name="SerNum"></param>
        ''' <remarks></remarks>
        Private Sub ProcessNumbers(ByVal b() As Byte, ByVal SerNum As String)
            Dim coder1 As New LicenseCrypto
            Try
                ' Any exception from hashing, decrypting or decoding leaves the licence invalid.
                DecodeId(LicenseCrypto.DecryptBytes(b, LicenseCrypto.HashKeyBytes(SerNum), Nothing))
            Catch ex As Exception
                _valid = False
            End Try
        End Sub

        ''' <summary>
        ''' Creates a new random Guid number
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks>Retries until at least two bytes are zero.</remarks>
        Private Function CreateUnique() As System.Guid
            Dim guidnew As Guid
            Dim ct As Integer
            Do
                ct = 0
                guidnew = System.Guid.NewGuid
                Dim b() As Byte = guidnew.ToByteArray

                ' The first four bytes become the XOR of the matching bytes in the other three
                ' 4-byte groups. This gives a check value based on bytes 4-15.
                b(0) = CByte(b(4) Xor b(8) Xor b(12))
                b(1) = CByte(b(5) Xor b(9) Xor b(13))
                b(2) = CByte(b(6) Xor b(10) Xor b(14))
                b(3) = CByte(b(7) Xor b(11) Xor b(15))

                guidnew = New Guid(b)

                ' Zero bytes are counted after the check bytes are set, because EncodeId drops two
                ' zero bytes to fit 16 bytes into 15.
                For i As Integer = 0 To 15
                    If b(i) = 0 Then ct += 1
                Next
            Loop Until ct >= 2

            Return guidnew
        End Function

        ''' <summary>
        ''' Converts 128 bits into 15 bytes that contain the actual guid
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function EncodeId() As Byte()
            ' _production must have at least two zero bytes, or Ct passes 14 and o is overrun.
            Dim b() As Byte = _production.ToByteArray

            Dim Ct As Integer = 1
            Dim offset As Byte
            Dim offset2 As Byte
            Dim fndfirst As Boolean

            Dim o(0 To 14) As Byte
            For i As Integer = 0 To 15
                ' Only the first two zero bytes are dropped. From the second one on, every byte is
                ' copied, including later zeros.
                If Not b(i) = 0 OrElse offset2 <> 0 Then
                    o(Ct) = b(i)
                    Ct += 1
                Else
                    If Not fndfirst Then
                        offset = CByte(i)
                        fndfirst = True
                    Else
                        offset2 = CByte(i)
                    End If
                End If
            Next
            ' The positions of the two dropped zero bytes go into one byte, first in the high
            ' nibble. For example, zeros at 3 and 9 give 3*16 Or 9 = 57.
            o(0) = CByte(offset * CByte(16) Or offset2)

            Return o
        End Function

        ''' <summary>
        ''' Converts the 15 bytes made by EncodeId back into the guid; the check bytes that
        ''' CreateUnique sets decide whether the licence is valid
        ''' </summary>
        Private Sub DecodeId(ByVal o() As Byte)
            _valid = False
            If o Is Nothing OrElse o.Length <> 15 Then Return

            ' The high nibble holds the position of the first dropped zero byte, the low nibble the
            ' second one, which always comes later.
            Dim offset As Integer = o(0) >> 4
            Dim offset2 As Integer = o(0) And 15
            If offset >= offset2 Then Return

            Dim b(0 To 15) As Byte
            Dim Ct As Integer = 1
            For i As Integer = 0 To 15
                If i <> offset AndAlso i <> offset2 Then
                    b(i) = o(Ct)
                    Ct += 1
                End If
            Next

            For i As Integer = 0 To 3
                If b(i) <> (b(i + 4) Xor b(i + 8) Xor b(i + 12)) Then Return
            Next

            _production = New Guid(b)
            _valid = True
        End Sub
#End Region

    End Class

End Namespace
