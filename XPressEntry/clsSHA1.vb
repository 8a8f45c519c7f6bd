' Computes a SHA-1 digest of a string, or of bytes decoded as ASCII, returning 40 lowercase hex
' characters or the 20 digest bytes. The message is packed into big-endian 32-bit words with SHA-1
' padding, then each 16-word block goes through the 80-round compression loop. The values live in
' signed Long variables, so every shift, rotation and addition goes through helpers that emulate
' unsigned 32-bit arithmetic with two power-of-two tables filled by the constructor.
Imports System.Text


Public Class clsSHA1
    ''' <summary>
    ''' Entry n has the low n+1 bits set, e.g. entry 7 is 255; used to drop bits a left shift would
    ''' push past bit 31.
    ''' </summary>
    Private m_lOnBits(30) As Long 'powers of 2 minus 1
    ''' <summary>
    ''' Entry n is 2^n; multiplying or dividing by it shifts by n bits.
    ''' </summary>
    Private m_l2Power(30) As Long ' powers of 2


    Private Const BITS_TO_A_BYTE As Long = 8
    Private Const BYTES_TO_A_WORD As Long = 4
    Private Const BITS_TO_A_WORD As Long = 32


    Public Sub New()
        m_lOnBits(0) = 1
        m_lOnBits(1) = 3
        m_lOnBits(2) = 7
        m_lOnBits(3) = 15
        m_lOnBits(4) = 31
        m_lOnBits(5) = 63
        m_lOnBits(6) = 127
        m_lOnBits(7) = 255
        m_lOnBits(8) = 511
        m_lOnBits(9) = 1023
        m_lOnBits(10) = 2047
        m_lOnBits(11) = 4095
        m_lOnBits(12) = 8191
        m_lOnBits(13) = 16383
        m_lOnBits(14) = 32767
        m_lOnBits(15) = 65535
        m_lOnBits(16) = 131071
        m_lOnBits(17) = 262143
        m_lOnBits(18) = 524287
        m_lOnBits(19) = 1048575
        m_lOnBits(20) = 2097151
        m_lOnBits(21) = 4194303
        m_lOnBits(22) = 8388607
        m_lOnBits(23) = 16777215
        m_lOnBits(24) = 33554431
        m_lOnBits(25) = 67108863
        m_lOnBits(26) = 134217727
        m_lOnBits(27) = 268435455
        m_lOnBits(28) = 536870911
        m_lOnBits(29) = 1073741823
        m_lOnBits(30) = 2147483647
        m_l2Power(0) = 1
        m_l2Power(1) = 2
        m_l2Power(2) = 4
        m_l2Power(3) = 8
        m_l2Power(4) = 16
        m_l2Power(5) = 32
        m_l2Power(6) = 64
        m_l2Power(7) = 128
        m_l2Power(8) = 256
        m_l2Power(9) = 512
        m_l2Power(10) = 1024
        m_l2Power(11) = 2048
        m_l2Power(12) = 4096
        m_l2Power(13) = 8192
        m_l2Power(14) = 16384
        m_l2Power(15) = 32768
        m_l2Power(16) = 65536
        m_l2Power(17) = 131072
        m_l2Power(18) = 262144
        m_l2Power(19) = 524288
        m_l2Power(20) = 1048576
        m_l2Power(21) = 2097152
        m_l2Power(22) = 4194304
        m_l2Power(23) = 8388608
        m_l2Power(24) = 16777216
        m_l2Power(25) = 33554432
        m_l2Power(26) = 67108864
        m_l2Power(27) = 134217728
        m_l2Power(28) = 268435456
        m_l2Power(29) = 536870912
        m_l2Power(30) = 1073741824
    End Sub

    ''' <summary>
    ''' Shifts left by multiplication: bits that would pass bit 31 are masked off first, and the bit
    ''' landing on bit 31 is ORed in as &amp;H80000000 instead of multiplied. Example: LShift(1, 4)
    ''' = 16. Shifts outside 0 to 31 raise runtime error 6.
    ''' </summary>
    Private Function LShift(lValue As Long, iShiftBits As Integer) As Long

        If iShiftBits = 0 Then
            LShift = lValue
            Exit Function
        ElseIf iShiftBits = 31 Then
            If lValue And 1 Then
                LShift = &H80000000
            Else
                LShift = 0
            End If
            Exit Function
        ElseIf iShiftBits < 0 Or iShiftBits > 31 Then
            Err.Raise(6)
        End If

        If (lValue And m_l2Power(31 - iShiftBits)) Then
            LShift = ((lValue And m_lOnBits(31 - (iShiftBits + 1))) * m_l2Power(iShiftBits)) Or &H80000000
        Else
            LShift = ((lValue And m_lOnBits(31 - iShiftBits)) * m_l2Power(iShiftBits))
        End If
    End Function


    ''' <summary>
    ''' Logical right shift by division: bits 1 to 30 are divided down and a set bit 31 is re-added
    ''' as 2^(31-n), so the sign never spreads. Example: RShift(&amp;H80000000, 4) = &amp;H08000000.
    ''' </summary>
    Private Function RShift(lValue As Long, iShiftBits As Integer) As Long

        If iShiftBits = 0 Then
            RShift = lValue
            Exit Function
        ElseIf iShiftBits = 31 Then
            If lValue And &H80000000 Then
                RShift = 1
            Else
                RShift = 0
            End If
            Exit Function
        ElseIf (iShiftBits < 0 Or iShiftBits > 31) Then
            Err.Raise(6)

        End If

        RShift = (lValue And &H7FFFFFFE) \ m_l2Power(iShiftBits)

        If (lValue And &H80000000) Then
            RShift = (RShift Or (&H40000000 \ m_l2Power(iShiftBits - 1)))
        End If

    End Function

    ''' <summary>
    ''' Adds modulo 2^32 without overflow: the low 30 bits are summed directly, then bits 30 and 31
    ''' are rebuilt by XOR from each operand's top bits and the carry out of bit 29; any carry past
    ''' bit 31 is dropped.
    ''' </summary>
    Private Function AddUnsigned(lX As Long, lY As Long) As Long

        Dim lX4 As Long
        Dim lY4 As Long
        Dim lX8 As Long
        Dim lY8 As Long
        Dim lResult As Long

        lX8 = lX And &H80000000
        lY8 = lY And &H80000000
        lX4 = lX And &H40000000
        lY4 = lY And &H40000000

        lResult = (lX And &H3FFFFFFF) + (lY And &H3FFFFFFF)

        ' Both bit 30s set: together they carry into bit 31, leaving any carry from the low sum as
        ' bit 30.
        If lX4 And lY4 Then
            lResult = lResult Xor &H80000000 Xor lX8 Xor lY8
        ElseIf lX4 Or lY4 Then
            ' Only one bit 30 set: if the low sum also reached bit 30 they carry, clearing bit 30
            ' and flipping bit 31; otherwise bit 30 is set.
            If lResult And &H40000000 Then
                lResult = lResult Xor &HC0000000 Xor lX8 Xor lY8
            Else
                lResult = lResult Xor &H40000000 Xor lX8 Xor lY8
            End If
        Else
            lResult = lResult Xor lX8 Xor lY8
        End If

        AddUnsigned = lResult

    End Function

    ''' <summary>
    ''' n must be 1 to 31, since n = 0 would ask RShift for a 32-bit shift and raise an error; the
    ''' rounds use 1, 5 and 30.
    ''' </summary>
    Private Function LRot(x As Long, n As Long) As Long
        Return LShift(x, n) Or RShift(x, BITS_TO_A_WORD - n)
    End Function

    ''' <summary>
    ''' Packs each character as one byte, four per word, first byte in the top bits, then adds the
    ''' 0x80 marker after the last byte and the bit length in the last two words. Example: "abc"
    ''' gives 16 words, word 0 = &amp;H61626380, word 15 = 24.
    ''' </summary>
    Private Function ConvertToWordArray(sMessage As String) As Long()

        Dim lMessageLength As Long
        Dim lNumberOfWords As Long
        Dim lWordArray() As Long
        Dim lBytePosition As Long
        Dim lByteCount As Long
        Dim lWordCount As Long

        lMessageLength = Len(sMessage)

        ' Message plus marker and 8 length bytes, rounded up to whole 64-byte blocks: length 55
        ' needs 16 words, length 56 needs 32.
        lNumberOfWords = (((lMessageLength + (64 \ BITS_TO_A_BYTE)) \ (512 \ BITS_TO_A_BYTE)) + 1) * (512 \ BITS_TO_A_WORD)
        ReDim lWordArray(lNumberOfWords - 1)

        lBytePosition = 0
        lByteCount = 0
        While lByteCount < lMessageLength

            lWordCount = lByteCount \ BYTES_TO_A_WORD
            lBytePosition = (3 - lByteCount Mod BYTES_TO_A_WORD) * BITS_TO_A_BYTE

            lWordArray(lWordCount) = lWordArray(lWordCount) Or LShift(AscB(Mid$(sMessage, lByteCount + 1, 1)), lBytePosition)
            lByteCount = lByteCount + 1

        End While

        lWordCount = lByteCount \ BYTES_TO_A_WORD
        lBytePosition = (3 - lByteCount Mod BYTES_TO_A_WORD) * BITS_TO_A_BYTE

        lWordArray(lWordCount) = lWordArray(lWordCount) Or LShift(&H80, lBytePosition)

        ' Bit length is length × 8; the word before it holds the bits above 32 that the left shift
        ' drops.
        lWordArray(lNumberOfWords - 1) = LShift(lMessageLength, 3)
        lWordArray(lNumberOfWords - 2) = RShift(lMessageLength, 29)

        ConvertToWordArray = lWordArray
    End Function

    ''' <summary>
    ''' Convert.ToByte(Char) throws OverflowException for characters above 255, so only 8-bit
    ''' characters can be hashed.
    ''' </summary>
    Private Function AscB(value As Char) As Byte
        Return Convert.ToByte(value)
    End Function
    ''' <summary>
    ''' k carries the five-word state from block to block; h0 to h4 are the standard SHA-1 initial
    ''' values, and the four 20-round stages use its mixing functions and constants.
    ''' </summary>
    Public Function CalcHashSHA1(sMessage As String) As String
        Dim k(4) As Long

        Dim t As Long
        Dim w(79) As Long
        Dim a As Long
        Dim b As Long
        Dim c As Long
        Dim d As Long
        Dim e As Long
        Dim temp As Long
        Dim f As Long
        Dim k1 As Long

        Const h0 As Long = &H67452301
        Const h1 As Long = &HEFCDAB89
        Const h2 As Long = &H98BADCFE
        Const h3 As Long = &H10325476
        Const h4 As Long = &HC3D2E1F0

        k(0) = h0
        k(1) = h1
        k(2) = h2
        k(3) = h3
        k(4) = h4

        Dim blockStart As Long
        Dim i As Long


        Dim x() As Long
        x = ConvertToWordArray(sMessage)

        For blockStart = 0 To UBound(x) Step 16

            a = k(0)
            b = k(1)
            c = k(2)
            d = k(3)
            e = k(4)


            For i = 0 To 15
                w(i) = x(blockStart + i)
            Next i

            ' Expands 16 words to 80: the XOR of words t-3, t-8, t-14 and t-16, rotated left by
            ' one.
            For i = 16 To 79
                w(i) = LRot((((w(i - 3) Xor w(i - 8)) Xor w(i - 14)) Xor w(i - 16)), 1)
            Next i


            For t = 0 To 79
                If t <= 19 Then
                    f = (b And c) Or ((Not b) And d)
                    k1 = &H5A827999
                ElseIf t <= 39 Then
                    f = b Xor c Xor d
                    k1 = &H6ED9EBA1
                ElseIf t <= 59 Then
                    f = (b And c) Or (b And d) Or (c And d)
                    k1 = &H8F1BBCDC
                ElseIf t <= 79 Then
                    f = b Xor c Xor d
                    k1 = &HCA62C1D6
                End If

                temp = AddUnsigned(AddUnsigned(AddUnsigned(AddUnsigned(LRot(a, 5), f), e), k1), w(t))
                e = d
                d = c
                c = LRot(b, 30)
                b = a
                a = temp
            Next t

            k(0) = AddUnsigned(a, k(0))
            k(1) = AddUnsigned(b, k(1))
            k(2) = AddUnsigned(c, k(2))
            k(3) = AddUnsigned(d, k(3))
            k(4) = AddUnsigned(e, k(4))

        Next blockStart


        ' Right(..., 8) pads each word to eight digits and drops the sign-extended upper digits
        ' Hex gives for a negative Long, so the result is always 40 characters.
        Return LCase(
            Right("00000000" & Hex(k(0)), 8) & Right("00000000" & Hex(k(1)), 8) & Right("00000000" & Hex(k(2)), 8) &
            Right("00000000" & Hex(k(3)), 8) & Right("00000000" & Hex(k(4)), 8))
    End Function

    ''' <summary>
    ''' ASCII decoding turns any byte above 0x7F into '?', so such bytes hash as 0x3F.
    ''' </summary>
    Public Function CalcHashSHA1(ba As Byte()) As String
        Dim sMessage As String
        sMessage = Encoding.ASCII.GetString(ba, 0, ba.Length)
        Return CalcHashSHA1(sMessage)
    End Function

    Public Function CalcHashSHA1AsByteArray(ba As Byte()) As Byte()
        Dim sMessage As String
        sMessage = Encoding.ASCII.GetString(ba, 0, ba.Length)
        Return HexStringToByteArray(CalcHashSHA1(sMessage))
    End Function

    Public Function CalcHashSHA1AsByteArray(sMessage As String) As Byte()
        Return HexStringToByteArray(CalcHashSHA1(sMessage))
    End Function

    ''' <summary>
    ''' Removes spaces and CR-LF pairs, then turns each pair of hex digits into a byte; text that is
    ''' not pure hex, has odd length or is empty returns Nothing.
    ''' </summary>
    Private Function HexStringToByteArray(strHex As String) As Byte()
        Dim binary As Byte() = Nothing
        Dim arraySize As Integer
        Dim count As Integer


        ' Any conversion error jumps to the return, handing back the array as built so far.
        On Error GoTo ErrHandler

        strHex = strHex.Replace(" ", "").Replace(vbCrLf, "")

        If Not System.Text.RegularExpressions.Regex.IsMatch(strHex, "\A\b[0-9a-fA-F]+\b\Z") OrElse strHex.Length Mod 2 > 0 OrElse strHex.Length <= 0 Then Exit Function

        arraySize = strHex.Length / 2
        ReDim binary(arraySize - 1)

        For count = 0 To arraySize - 1
            binary(count) = Convert.ToByte(Mid(strHex, count * 2 + 1, 2), 16)
        Next

ErrHandler:
        Return binary

    End Function
End Class
