Imports System.Security.Cryptography

Namespace Ralnorix.MachineLicense40

    ''' <summary>
    ''' SHA-256 hash algorithm computed with MaskedUInt32 arithmetic.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class si256managed : Inherits SHA256

#Region "Creation constructor and internal definitions"

        Public Sub New()

            m_state = New MaskedUInt32(7) {}
            m_buffer = New Byte(63) {}
            m_W = New MaskedUInt32(63) {}
            InitializeState()
        End Sub

        'Buffer holding extra data between calls to the core procesing routine.
        Private m_buffer As Byte()
        'Number of bytes processed
        Private m_count As Long

        'Current value of the hash
        Private m_state As MaskedUInt32()
        'Message schedular
        Private m_W As MaskedUInt32()

        'K table
        Private Shared ReadOnly K As MaskedUInt32() = {&H428A2F98UI, &H71374491UI, &HB5C0FBCFUI, &HE9B5DBA5UI, &H3956C25BUI, _
                &H59F111F1UI, &H923F82A4UI, &HAB1C5ED5UI, &HD807AA98UI, _
                &H12835B01UI, &H243185BEUI, &H550C7DC3UI, &H72BE5D74UI, _
                &H80DEB1FEUI, &H9BDC06A7UI, &HC19BF174UI, &HE49B69C1UI, _
                &HEFBE4786UI, &HFC19DC6UI, &H240CA1CCUI, &H2DE92C6FUI, _
                &H4A7484AAUI, &H5CB0A9DCUI, &H76F988DAUI, &H983E5152UI, _
                &HA831C66DUI, &HB00327C8UI, &HBF597FC7UI, &HC6E00BF3UI, _
                &HD5A79147UI, &H6CA6351UI, &H14292967UI, &H27B70A85UI, _
                &H2E1B2138UI, &H4D2C6DFCUI, &H53380D13UI, &H650A7354UI, _
                &H766A0ABBUI, &H81C2C92EUI, &H92722C85UI, &HA2BFE8A1UI, _
                &HA81A664BUI, &HC24B8B70UI, &HC76C51A3UI, &HD192E819UI, _
                &HD6990624UI, &HF40E3585UI, &H106AA070UI, &H19A4C116UI, _
                &H1E376C08UI, &H2748774CUI, &H34B0BCB5UI, &H391C0CB3UI, _
                &H4ED8AA4AUI, &H5B9CCA4FUI, &H682E6FF3UI, &H748F82EEUI, _
                &H78A5636FUI, &H84C87814UI, &H8CC70208UI, &H90BEFFFAUI, _
                &HA4506CEBUI, &HBEF9A3F7UI, &HC67178F2UI}

#End Region

#Region "Hashing magic"

        ''' <summary>
        ''' This pads out the data buffer and then process to give the final hash value
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Private Function ProcessFinalBlock() As Byte()

            ' The digest is 8 state words of 4 bytes each, so it is always 32 bytes.
            Dim hash As Byte() = New Byte(32 - 1) {}

            ' Pad the data block
            Dim bufferOffset As Integer = 64 - CInt((m_count And (64 - 1)))
            ' bufferOffset is the number of bytes that pad the message to the next 64-byte
            ' boundary. For example, 3 bytes buffered gives 61, so 3 + 61 = 64.
            Dim paddingSize As Integer = bufferOffset
            ' The padding must hold the 0x80 marker and the 8-byte length, which is 9 bytes. With
            ' 56 bytes buffered the offset is only 8, so padding grows to 72 and spans two blocks
            ' (56 + 72 = 128). With 0 bytes buffered it stays 64.
            If paddingSize <= 8 Then paddingSize += 64
            Dim padding As Byte() = New Byte(paddingSize - 1) {}
            padding(0) = &H80

            ' Write the size of the message in bits to the end of the padding
            Dim bitCount As Long = m_count * 8
            ' The bit count is taken before the padding goes through InternalHashCore, which also
            ' adds the padding to m_count. It is written big-endian, most significant byte first.
            padding(paddingSize - 8) = CByte(((bitCount >> 56) And &HFF))
            padding(paddingSize - 7) = CByte(((bitCount >> 48) And &HFF))
            padding(paddingSize - 6) = CByte(((bitCount >> 40) And &HFF))
            padding(paddingSize - 5) = CByte(((bitCount >> 32) And &HFF))
            padding(paddingSize - 4) = CByte(((bitCount >> 24) And &HFF))
            padding(paddingSize - 3) = CByte(((bitCount >> 16) And &HFF))
            padding(paddingSize - 2) = CByte(((bitCount >> 8) And &HFF))
            padding(paddingSize - 1) = CByte((bitCount And &HFF))
            ' After this call the padded total is a multiple of 64, so no bytes are left in
            ' m_buffer.
            InternalHashCore(padding, 0, padding.Length)

            ' Copy hash value to output
            StateToBytes(hash, m_state, 8)

            ' Set hash value to us
            Me.HashValue = hash
            Return hash

        End Function

        ''' <summary>
        ''' Rotate the value
        ''' </summary>
        ''' <param name="x">Value to rotate</param>
        ''' <param name="n">Number of bits to rotate</param>
        ''' <returns>Rotated value</returns>
        ''' <remarks></remarks>
        Private Shared Function RotateRight(ByVal x As UInteger, ByVal n As Integer) As UInteger
            ' All callers pass shift counts between 2 and 25.
            Return (x >> n) Or (x << (32 - n))
        End Function

        ''' <summary>
        ''' Consumes exactly one 64-byte block and adds its result into state.
        ''' </summary>
        Private Shared Sub ProcessBlock(ByRef W As MaskedUInt32(), ByRef state As MaskedUInt32(), ByRef inputBuffer As Byte())

            ' Cache State
            Dim a As MaskedUInt32 = state(0)
            ' The eight working words are copied so that state keeps the previous value until the
            ' additions at the end.
            Dim b As MaskedUInt32 = state(1)
            Dim c As MaskedUInt32 = state(2)
            Dim d As MaskedUInt32 = state(3)
            Dim e As MaskedUInt32 = state(4)
            Dim f As MaskedUInt32 = state(5)
            Dim g As MaskedUInt32 = state(6)
            Dim h As MaskedUInt32 = state(7)

            ' Copy the input buffer data in to the process buffer
            BytesToWords(W, 16, inputBuffer)

            ' Fill the rest of the message block
            CalculateMessageBlock(W)

            ' Each of the eight steps writes new names instead of moving the values along, so no
            ' shuffling is needed. After eight steps the values are back under a to h for the next
            ' pass. Eight passes give 64 rounds.
            Dim j As Integer = 0
            Dim t1 As MaskedUInt32
            Dim aa, bb, cc, dd, ee, ff, gg, hh As MaskedUInt32

            ' Process message in 8 rounds per pass
            Do
                ' t1 and the new a/e follow the standard SHA-256 round. All additions wrap modulo
                ' 2^32 in MaskedUInt32.
                t1 = h + CType(Sigma1256(e), MaskedUInt32) + CH(e, f, g) + K(j) + W(j)
                ee = d + t1
                aa = t1 + Sigma0256(a) + CType(Maj(CUInt(a), CUInt(b), CUInt(c)), MaskedUInt32)
                j += 1

                ' L = 1
                t1 = g + CType(Sigma1256(ee), MaskedUInt32) + CH(ee, e, f) + K(j) + W(j)
                ff = c + t1
                bb = t1 + Sigma0256(aa) + CType(Maj(CUInt(aa), CUInt(a), CUInt(b)), MaskedUInt32)
                j += 1

                ' L = 2
                t1 = f + CType(Sigma1256(ff), MaskedUInt32) + CH(ff, ee, e) + K(j) + W(j)
                gg = b + t1
                cc = t1 + Sigma0256(bb) + CType(Maj(CUInt(bb), CUInt(aa), CUInt(a)), MaskedUInt32)
                j += 1

                ' L = 3
                t1 = e + CType(Sigma1256(gg), MaskedUInt32) + CH(gg, ff, ee) + K(j) + W(j)
                hh = a + t1
                dd = t1 + Sigma0256(cc) + CType(Maj(CUInt(cc), CUInt(bb), CUInt(aa)), MaskedUInt32)
                j += 1

                ' L = 4
                t1 = ee + CType(Sigma1256(hh), MaskedUInt32) + CH(hh, gg, ff) + K(j) + W(j)
                h = aa + t1
                d = t1 + Sigma0256(dd) + CType(Maj(CUInt(dd), CUInt(cc), CUInt(bb)), MaskedUInt32)
                j += 1

                ' L = 5
                t1 = ff + CType(Sigma1256(h), MaskedUInt32) + CH(h, hh, gg) + K(j) + W(j)
                g = bb + t1
                c = t1 + Sigma0256(d) + CType(Maj(CUInt(d), CUInt(dd), CUInt(cc)), MaskedUInt32)
                j += 1

                ' L = 6
                t1 = gg + CType(Sigma1256(g), MaskedUInt32) + CH(g, h, hh) + K(j) + W(j)
                f = cc + t1
                b = t1 + Sigma0256(c) + CType(Maj(CUInt(c), CUInt(d), CUInt(dd)), MaskedUInt32)
                j += 1

                ' L = 7
                t1 = hh + CType(Sigma1256(f), MaskedUInt32) + CH(f, g, h) + K(j) + W(j)
                e = dd + t1
                a = t1 + Sigma0256(b) + CType(Maj(CUInt(b), CUInt(c), CUInt(d)), MaskedUInt32)
                j += 1

            Loop While j <= 63

            ' Each working word is added into its own state word. Changing this order would change
            ' the hash.
            state(0) += a
            state(1) += b
            state(2) += c
            state(3) += d
            state(4) += e
            state(5) += f
            state(6) += g
            state(7) += h

        End Sub

        Private Shared Function CH(ByVal x As MaskedUInt32, ByVal y As MaskedUInt32, ByVal z As MaskedUInt32) As MaskedUInt32
            ' Xor with all ones is a bitwise NOT, so this selects y where x is 1 and z where x is
            ' 0.
            Return (x And y) Xor ((x Xor CType(UInteger.MaxValue, MaskedUInt32)) And z)
        End Function

        Private Shared Sub CalculateMessageBlock(ByVal W As MaskedUInt32())
            ' Words 0 to 15 come from the block, and each later word depends on four earlier ones.
            ' This fills W up to index 63, one word per round.
            For j As Integer = 16 To 63
                W(j) = Gamma1256(W(j - 2)) + W(j - 7) + Gamma0256(W(j - 15)) + W(j - 16)
            Next
        End Sub

        Private Shared Function Sigma0256(ByVal x As MaskedUInt32) As MaskedUInt32
            Return CType(RotateRight(CUInt(x), 2) Xor RotateRight(CUInt(x), 13) Xor RotateRight(CUInt(x), 22), MaskedUInt32)
        End Function

        Private Shared Function Maj(ByVal x As UInteger, ByVal y As UInteger, ByVal z As UInteger) As UInteger
            ' Each bit takes the value held by at least two of the three inputs.
            Return (x And y) Xor (x And z) Xor (y And z)
        End Function

        Private Shared Function Gamma1256(ByVal x As MaskedUInt32) As MaskedUInt32
            Return CType(RotateRight(CUInt(x), 17) Xor RotateRight(CUInt(x), 19), MaskedUInt32) Xor (x >> 10)
        End Function

        Private Shared Function Gamma0256(ByVal x As MaskedUInt32) As MaskedUInt32
            Return CType(RotateRight(CUInt(x), 7) Xor RotateRight(CUInt(x), 18), MaskedUInt32) Xor (x >> 3)
        End Function

        ''' <summary>
        ''' Returns UInteger rather than MaskedUInt32, so callers convert the result before adding.
        ''' </summary>
        Private Shared Function Sigma1256(ByVal x As MaskedUInt32) As UInteger
            Return RotateRight(CUInt(x), 6) Xor RotateRight(CUInt(x), 11) Xor RotateRight(CUInt(x), 25)
        End Function

#End Region

#Region "Actual Class code"

        ''' <summary>
        ''' Initialize the hash value in to the state. The state is a form of scratch area for the code.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub InitializeState()
            ' Resetting m_count is required. The final length field and the buffer offset are both
            ' derived from it.
            Me.m_count = 0
            Me.m_state(0) = CType(&H6A09E667UI, MaskedUInt32)
            Me.m_state(1) = CType(&HBB67AE85UI, MaskedUInt32)
            Me.m_state(2) = CType(&H3C6EF372UI, MaskedUInt32)
            Me.m_state(3) = CType(&HA54FF53AUI, MaskedUInt32)
            Me.m_state(4) = CType(&H510E527FUI, MaskedUInt32)
            Me.m_state(5) = CType(&H9B05688CUI, MaskedUInt32)
            Me.m_state(6) = CType(&H1F83D9ABUI, MaskedUInt32)
            Me.m_state(7) = CType(&H5BE0CD19UI, MaskedUInt32)
        End Sub

        ''' <summary>
        ''' Every block of input from the SHA256 base class goes through InternalHashCore.
        ''' </summary>
        Protected Overrides Sub HashCore(ByVal rgb As Byte(), ByVal ibStart As Integer, ByVal cbSize As Integer)
            InternalHashCore(rgb, ibStart, cbSize)
        End Sub

        ''' <summary>
        ''' Fill data in to the hash buffer and call the appropriate function to process the buffer data.
        ''' This function is mostly about filling data in and detecting buffer full
        ''' </summary>
        ''' <param name="array"></param>
        ''' <param name="ibStart"></param>
        ''' <param name="cbSize"></param>
        ''' <remarks></remarks>
        Private Sub InternalHashCore(ByVal array As Byte(), ByVal ibStart As Integer, ByVal cbSize As Integer)

            ' Check current size of accumulation buffer
            Dim bufferLen As Integer = CInt((m_count And (64 - 1)))

            ' Updates the count
            m_count += cbSize

            ' Note that dataBuffer is the same array as m_buffer, so ProcessBlock reads what
            ' BlockCopy has just written.
            Dim state As MaskedUInt32() = m_state
            Dim dataBuffer As Byte() = m_buffer
            Dim W As MaskedUInt32() = m_W

            ' This completes a partly filled buffer first. For example, 60 bytes held and 10 new
            ' gives a copy of 4 and one block processed, and the remaining 6 go to offset 0.
            If (bufferLen > 0) AndAlso ((bufferLen + cbSize) >= 64) Then
                ' we have enough data so fill the buffer and process the data
                Buffer.BlockCopy(array, ibStart, m_buffer, bufferLen, 64 - bufferLen)
                ibStart += (64 - bufferLen)
                cbSize -= 64 - bufferLen
                ProcessBlock(W, state, dataBuffer)
                bufferLen = 0
            End If

            ' Copy data in to the buffer and process it
            While cbSize >= 64
                ' Full blocks are still copied through m_buffer, because ProcessBlock reads only
                ' that buffer.
                Buffer.BlockCopy(array, ibStart, m_buffer, 0, 64)
                ibStart += 64
                cbSize -= 64
                ProcessBlock(W, state, dataBuffer)
            End While

            ' Copy any remaining data to the buffer
            If cbSize > 0 Then
                ' Fewer than 64 bytes remain here. They wait for the next call or for the final
                ' padding.
                Buffer.BlockCopy(array, ibStart, m_buffer, bufferLen, cbSize)
            End If

        End Sub

        Protected Overrides Function HashFinal() As Byte()
            Return ProcessFinalBlock()
        End Function

        ''' <summary>
        ''' Clearing m_buffer and m_W alongside the state means the next message starts with no data
        ''' from the previous one.
        ''' </summary>
        Public Overrides Sub Initialize()
            InitializeState()
            Array.Clear(m_buffer, 0, m_buffer.Length)
            Array.Clear(m_W, 0, m_W.Length)
        End Sub
#End Region

#Region "Managed Array Serializer"

        ''' <summary>
        ''' Serializes the state array to a byte array
        ''' </summary>
        ''' <param name="output"></param>
        ''' <param name="counterArray"></param>
        ''' <param name="counterLength"></param>
        ''' <remarks></remarks>
        Friend Shared Sub StateToBytes(ByVal output As Byte(), ByVal counterArray As MaskedUInt32(), ByVal counterLength As Integer)

            ' Writes big-endian, 4 bytes per word. Output must hold 4 * counterLength bytes.
            Dim i As Integer = 0
            Dim j As Integer = 0
            While i < counterLength
                output(j) = CByte(CUInt((counterArray(i) >> 24) And CType(255UI, MaskedUInt32)))
                output(j + 1) = CByte(CUInt((counterArray(i) >> 16) And CType(255UI, MaskedUInt32)))
                output(j + 2) = CByte(CUInt((counterArray(i) >> 8) And CType(255UI, MaskedUInt32)))
                output(j + 3) = CByte(CUInt(counterArray(i) And CType(255UI, MaskedUInt32)))
                i += 1
                j += 4
            End While
        End Sub

        ''' <summary>
        ''' Deserializes a byte array in to a word array
        ''' This is a helper function as Buffer.BlockCopy does not offer the required functionality
        ''' </summary>
        ''' <param name="output"></param>
        ''' <param name="counterLength"></param>
        ''' <param name="Data"></param>
        ''' <remarks>This needs to be efficient as it gets used a lot</remarks>
        Friend Shared Sub BytesToWords(ByVal output As MaskedUInt32(), ByVal counterLength As Integer, ByVal Data As Byte())

            ' Reads 4 * counterLength bytes big-endian. For example, bytes 01 02 03 04 become
            ' &H01020304.
            Dim i As Integer = 0
            Dim j As Integer = 0
            While i < counterLength
                output(i) = CType(CUInt(Data(j)), MaskedUInt32) << 24 Or CType(CUInt(Data(j + 1)), MaskedUInt32) << 16 Or CType(CUInt(Data(j + 2)), MaskedUInt32) << 8 Or CType(CUInt(Data(j + 3)), MaskedUInt32)
                i += 1
                j += 4
            End While

        End Sub

#End Region

    End Class

End Namespace
