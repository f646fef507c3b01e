Imports System.IO
Imports System.Security.Cryptography

Namespace Utilities
''' <summary>
''' Streaming digest with MD5's structure. Callers feed bytes through Update, then FinalizeHash pads
''' the message and appends its bit length, after which DigestHex and GetDigestBytes read the
''' 16-byte result. The shared Encrypt and Decrypt use the digest of passphrase plus salt as an AES
''' key.
''' </summary>
Public Class EvvaLinHash
    Const BlockSize As Int32 = 64
    ''' <summary>
    ''' Mask that keeps the low 32 bits of a UInt64 sum, giving arithmetic modulo 2^32 before
    ''' Convert.ToUInt32, which would throw on any larger value.
    ''' </summary>
    Const MaxUInt32 As UInt64 = 4294967295         'UInt32.MaxValue
    Const S11 As Int32 = 7, S12 As Int32 = 12, S13 As Int32 = 17, S14 As Int32 = 22                  'Shift Constants
    Const S21 As Int32 = 5, S22 As Int32 = 9, S23 As Int32 = 14, S24 As Int32 = 20
    Const S31 As Int32 = 4, S32 As Int32 = 11, S33 As Int32 = 16, S34 As Int32 = 23
    Const S41 As Int32 = 6, S42 As Int32 = 10, S43 As Int32 = 15, S44 As Int32 = 21
    ''' <summary>
    ''' Set by FinalizeHash so that a second call returns at once instead of padding the message
    ''' again.
    ''' </summary>
    Dim m_finalized As Boolean
    ''' <summary>
    ''' Holds the partial block of fewer than 64 bytes left between Update calls; its fill level is
    ''' never stored, it is derived from m_count.
    ''' </summary>
    Dim m_buffer(63) As Byte
    ''' <summary>
    ''' Message length in bits as two 32-bit words, low word first, so totals beyond 2^32 bits carry
    ''' into m_count(1); FinalizeHash encodes both as 8 little-endian bytes.
    ''' </summary>
    Dim m_count(1) As UInt32
    ''' <summary>
    ''' Four 32-bit chaining words; each Transform call updates them once per 64-byte block.
    ''' </summary>
    Dim m_state(3) As UInt32
    ''' <summary>
    ''' The 16-byte result, filled only by FinalizeHash and all zero until then.
    ''' </summary>
    Dim m_digest(15) As Byte
    ''' <summary>
    ''' Padding block of a single &amp;H80 byte followed by zeros; FinalizeHash feeds 1 to 64 bytes
    ''' of it.
    ''' </summary>
    Private Shared s_padding() As Byte
    Private Shared s_aesIV() As Byte
    ''' <summary>
    ''' Builds the shared padding block and AES IV once for all instances.
    ''' </summary>
    Shared Sub New()
        ReDim s_padding(63)
        s_aesIV = New Byte() {&H3, &H2C, &H41, &HC, &H5F, &H7B, &H54, &HF0, &HE5, &HA7, &HA, &H9A, &H2D, &H59, &H67, &HDB}
        s_padding(0) = &H80
        For I As Integer = 1 To 63
            s_padding(I) = 0
        Next
    End Sub

    Public Sub New()
        Clear()
    End Sub

    ''' <summary>
    ''' Resets the bit count and the chaining words; only the constructor calls it, so an instance
    ''' starts hashing from scratch once.
    ''' </summary>
    Private Sub Clear()
        m_finalized = False
        m_count(0) = 0
        m_count(1) = 0

        m_state(0) = &H67452301UI
        m_state(1) = &HEFCDAB89UI
        m_state(2) = &H98BADCFEUI
        m_state(3) = &H10325476UI
    End Sub

#Region "Core functions"
    ''' <summary>
    ''' Addition modulo 2^32, for example &amp;HFFFFFFFF + 2 gives &amp;H100000001 in UInt64, which
    ''' masks to 1.
    ''' </summary>
    Private Function AddUnsigned(x As UInt32, y As UInt32) As UInt32
        Return Convert.ToUInt32((Convert.ToUInt64(x) + Convert.ToUInt64(y)) And MaxUInt32)
    End Function
    ''' <summary>
    ''' Bitwise select: each result bit comes from c where b is 1 and from D where b is 0.
    ''' </summary>
    Private Function FuncF(ByVal b As UInt32, ByVal c As UInt32, ByVal D As UInt32) As UInt32
        Return ((b And c) Or ((Not b) And D))
    End Function

    ''' <summary>
    ''' Bitwise select driven by D: bits of b where D is 1, bits of c where D is 0.
    ''' </summary>
    Private Function FuncG(ByVal b As UInt32, ByVal c As UInt32, ByVal D As UInt32) As UInt32
        Return ((b And D) Or (c And (Not D)))
    End Function

    ''' <summary>
    ''' Bitwise parity of the three words.
    ''' </summary>
    Private Function FuncH(ByVal b As UInt32, ByVal c As UInt32, ByVal D As UInt32) As UInt32
        Return b Xor c Xor D
    End Function

    ''' <summary>
    ''' Third input is inverted and ORed with b before the XOR with c.
    ''' </summary>
    Private Function FuncI(ByVal b As UInt32, ByVal c As UInt32, ByVal D As UInt32) As UInt32
        Return c Xor (b Or (Not D))
    End Function

    ''' <summary>
    ''' Callers pass shifts from 4 to 23; for example x = &amp;H80000001 with n = 1 gives
    ''' &amp;H00000003, because the top bit wraps to bit 0.
    ''' </summary>
    Private Function RotateLeft(ByVal x As UInt32, ByVal n As Int32) As UInt32
        Return ((x << n) Or (x >> (32 - n)))
    End Function

    ''' <summary>
    ''' Widening to UInt64 means the four 32-bit terms (sum below 2^34) cannot overflow before
    ''' masking. The result goes back through ByRef a, which is how Transform's rotated argument
    ''' order chooses the variable each step updates.
    ''' </summary>
    Private Sub FF(ByRef a As UInt32, ByVal b As UInt32, ByVal c As UInt32, ByVal D As UInt32, ByVal X As UInt32, ByVal s As UInt32, ByVal T_i As UInt32)
        ' The algorithm is b + ( ( a + ( ( b and c ) or ( (not b) and d ) ) + X + T_i )  <<< s)
        Dim toAdd As UInt64 = Convert.ToUInt64(a) + Convert.ToUInt64(FuncF(b, c, D)) + Convert.ToUInt64(X) + Convert.ToUInt64(T_i)
        Dim added As UInt64 = toAdd And MaxUInt32
        Dim rotated As UInt64 = RotateLeft(Convert.ToUInt32(added), Convert.ToInt32(s))
        rotated += b
        a = Convert.ToUInt32(rotated And MaxUInt32)
    End Sub

    ''' <summary>
    ''' Same arithmetic as FF, with FuncG as the mixing function.
    ''' </summary>
    Private Sub GG(ByRef a As UInt32, ByVal b As UInt32, ByVal c As UInt32, ByVal D As UInt32, ByVal X As UInt32, ByVal s As UInt32, ByVal T_i As UInt32)
        ' The algorithm is b + ( ( a + ( ( b and d ) or ( c and (not d) ) ) + X + T_i )  <<< s)
        Dim toAdd As UInt64 = Convert.ToUInt64(a) + Convert.ToUInt64(FuncG(b, c, D)) + Convert.ToUInt64(X) + Convert.ToUInt64(T_i)
        Dim added As UInt64 = toAdd And MaxUInt32
        Dim rotated As UInt64 = RotateLeft(Convert.ToUInt32(added), Convert.ToInt32(s))
        rotated += b
        a = Convert.ToUInt32(rotated And MaxUInt32)
    End Sub

    ''' <summary>
    ''' Same arithmetic as FF, with FuncH as the mixing function.
    ''' </summary>
    Private Sub HH(ByRef a As UInt32, ByVal b As UInt32, ByVal c As UInt32, ByVal D As UInt32, ByVal X As UInt32, ByVal s As UInt32, ByVal T_i As UInt32)
        ' The algorithm is b + ( ( a + ( b xor c xor d ) + X + T_i )  <<< s)
        Dim toAdd As UInt64 = Convert.ToUInt64(a) + Convert.ToUInt64(FuncH(b, c, D)) + Convert.ToUInt64(X) + Convert.ToUInt64(T_i)
        Dim added As UInt64 = toAdd And MaxUInt32
        Dim rotated As UInt64 = RotateLeft(Convert.ToUInt32(added), Convert.ToInt32(s))
        rotated += b
        a = Convert.ToUInt32(rotated And MaxUInt32)
    End Sub

    ''' <summary>
    ''' Same arithmetic as FF, with FuncI as the mixing function.
    ''' </summary>
    Private Sub II(ByRef a As UInt32, ByVal b As UInt32, ByVal c As UInt32, ByVal D As UInt32, ByVal X As UInt32, ByVal s As UInt32, ByVal T_i As UInt32)
        ' The algorithm is b + ( ( a + ( c xor ( b or (not d) ) ) + X + T_i )  <<< s)
        Dim toAdd As UInt64 = Convert.ToUInt64(a) + Convert.ToUInt64(FuncI(b, c, D)) + Convert.ToUInt64(X) + Convert.ToUInt64(T_i)
        Dim added As UInt64 = toAdd And MaxUInt32
        Dim rotated As UInt64 = RotateLeft(Convert.ToUInt32(added), Convert.ToInt32(s))
        rotated += b
        a = Convert.ToUInt32(rotated And MaxUInt32)
    End Sub

    ''' <summary>
    ''' Packs each 4 bytes into one word with the first byte lowest, so 01 02 03 04 becomes
    ''' &amp;H04030201. pData must be a multiple of 4 and at most 64 bytes, because pdwX holds 16
    ''' words.
    ''' </summary>
    Private Sub Decode(ByVal pdwX() As UInt32, ByVal pData() As Byte)
        ' Cannot use BlockCopy because we have to do endian juggling.
        Dim iData As Integer = 0
        Dim w As Int32 = 0
        While (iData < pData.Length)
            Dim l0 As UInt32 = CType(pData(iData), UInt32)
            Dim l1 As UInt32 = CType(pData(iData + 1), UInt32)
            Dim l2 As UInt32 = CType(pData(iData + 2), UInt32)
            Dim l3 As UInt32 = CType(pData(iData + 3), UInt32)

            pdwX(w) = l0 Or (l1 << 8) Or (l2 << 16) Or (l3 << 24)
            iData += 4
            w += 1
        End While
    End Sub

    ''' <summary>
    ''' Inverse of Decode: writes each word as 4 bytes, lowest first. pDest needs 4 bytes per word,
    ''' so 2 count words give 8 bytes and 4 state words give 16.
    ''' </summary>
    Private Sub Encode(ByVal pDest() As Byte, ByVal pSrc() As UInt32)
        Dim i As Int32 = 0, j As Int32
        While (i < pSrc.Length)
            pDest(j) = Convert.ToByte(pSrc(i) And 255)
            pDest(j + 1) = Convert.ToByte((pSrc(i) >> 8) And 255)
            pDest(j + 2) = Convert.ToByte((pSrc(i) >> 16) And 255)
            pDest(j + 3) = Convert.ToByte((pSrc(i) >> 24) And 255)
            i += 1
            j += 4
        End While
    End Sub
#End Region

    ''' <summary>
    ''' Compresses one 64-byte block in 64 steps: four rounds of 16, each with its own mixing
    ''' function, message-word order and shift amounts. Rotating the argument order rotates which
    ''' local variable each step updates. The results are then added into m_state.
    ''' </summary>
    Private Sub Transform(ByVal pData() As Byte)

        Dim a, b, c, D As UInt32
        Dim x(15) As UInt32
        a = m_state(0)
        b = m_state(1)
        c = m_state(2)
        D = m_state(3)

        ' Must run before the rounds, because every step reads its message word from x.
        Decode(x, pData)

        ''Round 1 -- same as (F)
        FF(a, b, c, D, x(0), 7, 3614090360)
        '// 0xd76aa478
        FF(D, a, b, c, x(1), 12, 3905402710)
        '// 0xe8c7b756
        FF(c, D, a, b, x(2), 17, 606105819)
        '// 0x242070db
        FF(b, c, D, a, x(3), 22, 3250441966)
        '// 0xc1bdceee
        FF(a, b, c, D, x(4), 7, 4118548399)
        '// 0xf57c0faf
        FF(D, a, b, c, x(5), 12, 1200080426)
        '// 0x4787c62a
        FF(c, D, a, b, x(6), 17, 2821735955)
        '// 0xa8304613
        FF(b, c, D, a, x(7), 22, 4249261313)
        '// 0xfd469501
        FF(a, b, c, D, x(8), 7, 1770035416)
        '// 0x698098d8
        FF(D, a, b, c, x(9), 12, 2336552879)
        '// 0x8b44f7af
        FF(c, D, a, b, x(10), 17, 4294925233)
        '// 0xffff5bb1
        FF(b, c, D, a, x(11), 22, 2304563134)
        '// 0x895cd7be
        FF(a, b, c, D, x(12), 7, 1804603682)
        '// 0x6b901122
        FF(D, a, b, c, x(13), 12, 4254626195)
        '// 0xfd987193
        FF(c, D, a, b, x(14), 17, 2792965006)
        '// 0xa679438e
        FF(b, c, D, a, x(15), 22, 1236535329)
        '// 0x49b40821

        ''Round 2 ' same as (G)
        GG(a, b, c, D, x(1), 5, 4129170786)
        '// 0xf61e2562
        GG(D, a, b, c, x(6), 9, 3225465664)
        '// 0xc040b340
        GG(c, D, a, b, x(11), 14, 643717713)
        '// 0x265e5a51
        GG(b, c, D, a, x(0), 20, 3921069994)
        '// 0xe9b6c7aa
        GG(a, b, c, D, x(5), 5, 3593408605)
        '// 0xd62f105d
        GG(D, a, b, c, x(10), 9, 38016083)
        '// 0x2441453
        GG(c, D, a, b, x(15), 14, 3634488961)
        '// 0xd8a1e681
        GG(b, c, D, a, x(4), 20, 3889429448)
        '// 0xe7d3fbc8
        GG(a, b, c, D, x(9), 5, 568446438)
        '// 0x21e1cde6
        GG(D, a, b, c, x(14), 9, 3275163606)
        '// 0xc33707d6
        GG(c, D, a, b, x(3), 14, 4107603335)
        '// 0xf4d50d87
        GG(b, c, D, a, x(8), 20, 1163531501)
        '// 0x455a14ed
        GG(a, b, c, D, x(13), 5, 2850285829)
        '// 0xa9e3e905
        GG(D, a, b, c, x(2), 9, 4243563512)
        '// 0xfcefa3f8
        GG(c, D, a, b, x(7), 14, 1735328473)
        '// 0x676f02d9
        GG(b, c, D, a, x(12), 20, 2368359562)
        '// 0x8d2a4c8a

        ''Round 3
        HH(a, b, c, D, x(5), 4, 4294588738)
        ''0xfffa3942
        HH(D, a, b, c, x(8), 11, 2272392833)
        ''0x8771f681
        HH(c, D, a, b, x(11), 16, 1839030562)
        ''0x6d9d6122
        HH(b, c, D, a, x(14), 23, 4259657740)
        ''0xfde5380c
        HH(a, b, c, D, x(1), 4, 2763975236)
        ''0xa4beea44
        HH(D, a, b, c, x(4), 11, 1272893353)
        ''0x4bdecfa9
        HH(c, D, a, b, x(7), 16, 4139469664)
        ''0xf6bb4b60
        HH(b, c, D, a, x(10), 23, 3200236656)
        ''0xbebfbc70
        HH(a, b, c, D, x(13), 4, 681279174)
        ''0x289b7ec6
        HH(D, a, b, c, x(0), 11, 3936430074)
        ''0xeaa127fa
        HH(c, D, a, b, x(3), 16, 3572445317)
        ''0xd4ef3085
        HH(b, c, D, a, x(6), 23, 76029189)
        ''0x4881d05
        HH(a, b, c, D, x(9), 4, 3654602809)
        ''0xd9d4d039
        HH(D, a, b, c, x(12), 11, 3873151461)
        ''0xe6db99e5
        HH(c, D, a, b, x(15), 16, 530742520)
        ''0x1fa27cf8
        HH(b, c, D, a, x(2), 23, 3299628645)
        ''0xc4ac5665

        ''Round 4 // same as (I)
        II(a, b, c, D, x(0), 6, 4096336452)
        ''0xf4292244
        II(D, a, b, c, x(7), 10, 1126891415)
        ''0x432aff97
        II(c, D, a, b, x(14), 15, 2878612391)
        ''0xab9423a7
        II(b, c, D, a, x(5), 21, 4237533241)
        ''0xfc93a039
        II(a, b, c, D, x(12), 6, 1700485571)
        ''0x655b59c3
        II(D, a, b, c, x(3), 10, 2399980690)
        ''0x8f0ccc92
        II(c, D, a, b, x(10), 15, 4293915773)
        ''0xffeff47d
        II(b, c, D, a, x(1), 21, 2240044497)
        ''0x85845dd1
        II(a, b, c, D, x(8), 6, 1873313359)
        ''0x6fa87e4f
        II(D, a, b, c, x(15), 10, 4264355552)
        ''0xfe2ce6e0
        II(c, D, a, b, x(6), 15, 2734768916)
        ''0xa3014314
        II(b, c, D, a, x(13), 21, 1309151649)
        ''0x4e0811a1
        II(a, b, c, D, x(4), 6, 4149444226)
        ''0xf7537e82
        II(D, a, b, c, x(11), 10, 3174756917)
        ''0xbd3af235
        II(c, D, a, b, x(2), 15, 718787259)
        ''0x2ad7d2bb
        II(b, c, D, a, x(9), 21, 3951481745)
        ''0xeb86d391

        m_state(0) = AddUnsigned(m_state(0), a)
        m_state(1) = AddUnsigned(m_state(1), b)
        m_state(2) = AddUnsigned(m_state(2), c)
        m_state(3) = AddUnsigned(m_state(3), D)

        ' The rounds pass x elements by value and never change them, so this writes back the same
        ' bytes pData came in with.
        Encode(pData, x)

        ''Zero out original values in x()
        For i As Integer = 0 To 15
            ' Clears the local copies of the message words.
            x(i) = 0
        Next i
    End Sub

    ''' <summary>
    ''' Adds the first length bytes of input to the running hash. Whole 64-byte blocks are
    ''' transformed at once, and any tail shorter than a block waits in m_buffer. length must not
    ''' exceed input's size.
    ''' </summary>
    Public Sub Update(ByVal input() As Byte, ByVal length As UInt32)
        Dim pData(63) As Byte
        ' Number of bytes already waiting in m_buffer, taken before the count grows; after 100
        ' bytes the count is 800 bits, 800 \ 8 = 100, and 100 Mod 64 = 36.
        Dim Index As Int32 = CType(((m_count(0) \ 8) Mod 64), Int32)

        ' Adds the new bits to the low word, wrapping at 2^32.
        m_count(0) = CUInt((CULng(m_count(0)) + (length << 3)) And MaxUInt32)

        ' A wrapped sum ends smaller than what was added, which signals a carry into the high
        ' word.
        If (m_count(0) < (length << 3)) Then
            m_count(1) = m_count(1) + 1
        End If

        ' The UInt32 shift length << 3 drops the top 3 bits of length; length >> 29 adds them to
        ' the high word, so length &H20000000 shifts to 0 but adds 1 here, which is 2^32 bits.
        m_count(1) = m_count(1) + (length >> 29)
        Dim I As Int32
        Dim PartLen As Int32 = 64 - Index
        ' Example: with 36 bytes buffered and length 30, PartLen is 28, so 28 bytes complete the
        ' block, no further full block fits (28 + 64 > 30), and the last 2 bytes go to m_buffer at
        ' index 0.
        If (length >= PartLen) Then
            For I = 0 To PartLen - 1
                m_buffer(Index + I) = input(I)
            Next I
            Transform(m_buffer)
            I = PartLen
            ' Full blocks are copied straight from input into pData, leaving m_buffer alone.
            While (I + 64 <= length)
                Array.Copy(input, I, pData, 0, 64)
                Transform(pData)
                I = I + 64
            End While
            ' The buffer was just emptied by the Transform above, so the leftover tail starts at
            ' 0.
            Index = 0
        Else
            I = 0
        End If

        ' Stores the leftover tail; with length 0 nothing is copied.
        Array.Copy(input, I, m_buffer, Index, length - I)
    End Sub

    ''' <summary>
    ''' Pads the message to 56 bytes past a block boundary, appends the 8-byte bit length to
    ''' complete the final block, and then writes the digest. Afterwards buffer and count are
    ''' cleared, and later calls do nothing.
    ''' </summary>
    Public Sub FinalizeHash()
        If (m_finalized) Then
            Exit Sub
        End If
        Dim pCount(7) As Byte ''decl a byte array of 8 items
        ' The length is captured before padding, because the two Update calls below advance
        ' m_count.
        Encode(pCount, m_count)
        Dim Index As UInt32 = ((m_count(0) \ 8UI) Mod 64UI)
        Dim PadLen As UInt32

        ' Example: 36 bytes buffered gives PadLen 20, reaching 56; 60 buffered gives PadLen 60,
        ' reaching 120, so the length closes a second block at 128.
        If CType(Index, Int64) < 56 Then
            PadLen = 56 - Index
        Else
            PadLen = 120 - Index
        End If

        ' After this call exactly 56 bytes wait in m_buffer, leaving room for the 8-byte length.
        Update(s_padding, PadLen)

        ''Append the length, then store A,B,C,D in little-endian order
        Update(pCount, 8)
        ' The digest is the chaining words in little-endian byte order.
        Encode(m_digest, m_state)
        ' The chaining words stay in m_state; only the buffer and count are wiped.
        Array.Clear(m_buffer, 0, m_buffer.Length)
        Array.Clear(m_count, 0, m_count.Length)
        ''Erase sensitive information
        m_finalized = True
    End Sub


    'Form string representing the Message Digest.
    Public Function DigestHex() As String
        ' Builds 32 lowercase hex characters, two per digest byte; before FinalizeHash this is all
        ' zeros.
        Dim result As String = ""
        Dim I As Int32 = 0
        Do While I <= 15
            result &= m_digest(I).ToString("x2")
            I = I + 1
        Loop
        Return result
    End Function

    ''' <summary>
    ''' One-shot hashing of a whole array; argInput must not be Nothing.
    ''' </summary>
    Public Sub ComputeHash(ByVal argInput() As Byte)
        Update(argInput, System.Convert.ToUInt32(argInput.Length))
        FinalizeHash()
    End Sub

    ''' <summary>
    ''' Returns a copy, so callers cannot alter m_digest.
    ''' </summary>
    Public Function GetDigestBytes() As Byte()
        Dim bytePtr(15) As Byte
        Array.Copy(m_digest, bytePtr, m_digest.Length)
        Return bytePtr
    End Function

    ''' <summary>
    ''' Output is Base64 of: 8 salt bytes followed by the AES-CBC ciphertext, with every byte XORed
    ''' with &amp;H81. Any exception yields an empty string.
    ''' </summary>
    Public Shared Function Encrypt(ByVal pString As String, Optional ByVal salt As String = "", Optional ByVal argPassPhrase As String = "", Optional ByVal legacyWelcomingMessage As String = "Thank you for using EvvaLin.") As String
        Dim result As String = ""
        Try
            ' An empty passphrase falls back to legacyWelcomingMessage, which Decrypt must then
            ' also use.
            If argPassPhrase.Length < 1 Then
                argPassPhrase = legacyWelcomingMessage
            End If

            ' A given salt is kept only if it is 8 characters and 8 UTF-8 bytes, meaning
            ' single-byte characters, because Decrypt reads the salt back as exactly the first 8
            ' bytes.
            If salt.Length <> 8 OrElse System.Text.Encoding.UTF8.GetByteCount(salt) <> 8 Then
                salt = ""
                Dim saltbytes(8) As Byte
                Dim cRandom As Security.Cryptography.RandomNumberGenerator = Security.Cryptography.RandomNumberGenerator.Create
                cRandom.GetBytes(saltbytes)
                If TypeOf cRandom Is IDisposable Then
                    DirectCast(cRandom, IDisposable).Dispose()
                End If
                For I As Integer = 1 To 8
                    ' n runs 1 to 61: 1-26 map to A-Z, 27-52 to a-z, 53-61 to 0-8. Byte 200 gives
                    ' 200 Mod 61 + 1 = 18, which is 'R'; byte 100 gives 40, which is 'n'.
                    Dim n As Integer = saltbytes(I - 1) Mod 61 + 1

                    If (n <= 26) Then
                        salt &= CChar(Chr(n + Asc("A") - 1))
                    ElseIf (n <= 26 * 2) Then
                        salt &= CChar(Chr(n + Asc("a") - 26 - 1))
                    Else
                        salt &= CChar(Chr(n + Asc("0") - 26 * 2 - 1))
                    End If
                Next I
            End If


            With New EvvaLinHash()
                ' The 16-byte digest of passphrase & salt becomes a 128-bit AES key, so a
                ' different salt gives a different key.
                .ComputeHash(System.Text.Encoding.UTF8.GetBytes(argPassPhrase & salt))
                Dim keyBytes() As Byte = .GetDigestBytes()
                Dim bValue As Byte() = System.Text.Encoding.UTF8.GetBytes(pString)
                Using encryptor As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
                    encryptor.Mode = CipherMode.CBC
                    ' The IV is one shared value, so equal passphrase, salt and text always
                    ' produce equal output.
                    Using cryptoTransform As ICryptoTransform = encryptor.CreateEncryptor(keyBytes, s_aesIV)
                        Using mStream As New MemoryStream()
                            Using msCombined As New MemoryStream()
                                Dim bSalt As Byte() = System.Text.Encoding.UTF8.GetBytes(salt)
                                ' The salt goes in front unencrypted, so Decrypt can rebuild the
                                ' key.
                                msCombined.Write(bSalt, 0, bSalt.Length)
                                Using cryptoStream As New CryptoStream(mStream, cryptoTransform, CryptoStreamMode.Write)
                                    cryptoStream.Write(bValue, 0, bValue.Length)
                                    cryptoStream.FlushFinalBlock()
                                    cryptoStream.Close()
                                End Using
                                msCombined.Write(mStream.ToArray(), 0, mStream.ToArray.Length)
                                Dim rValue() As Byte = msCombined.ToArray()
                                For I As Integer = 0 To UBound(rValue)
                                    ' Every byte, salt included, is XORed with &H81; Decrypt
                                    ' reverses this before reading the salt.
                                    rValue(I) = CByte(rValue(I) Xor &H81)
                                Next
                                result = Convert.ToBase64String(rValue)
                                msCombined.Close()
                            End Using
                            mStream.Close()
                        End Using
                    End Using
                End Using
            End With
        Catch ex As Exception
            ' no action needed
        End Try
        Return result
    End Function

    Public Shared Function Decrypt(ByVal pCompressedString As String, Optional ByVal argPassPhrase As String = "", Optional ByVal legacyWelcomingMessage As String = "Thank you for using EvvaLin.") As String
        Dim result As String = ""
        Try
            ' Undoes the Base64 layer; invalid Base64 throws, which ends in the empty result.
            Dim cCmd As Byte() = Convert.FromBase64String(pCompressedString)

            ' Input too short to contain the salt returns an empty string.
            If cCmd.Length >= 8 Then
                For I As Integer = 0 To UBound(cCmd)
                    cCmd(I) = CByte(cCmd(I) Xor &H81)
                Next
                Dim salt As String = ""
                ' The first 8 bytes hold the salt, and the key is rebuilt exactly as in Encrypt.
                salt = System.Text.Encoding.UTF8.GetString(cCmd, 0, 8)
                If argPassPhrase.Length < 1 Then
                    argPassPhrase = legacyWelcomingMessage
                End If
                Dim keyBytes() As Byte
                With New EvvaLinHash
                    .ComputeHash(System.Text.Encoding.UTF8.GetBytes(argPassPhrase & salt))
                    keyBytes = .GetDigestBytes()
                End With
                Using Decryptor As Security.Cryptography.Aes = Security.Cryptography.Aes.Create()
                    Decryptor.Mode = CipherMode.CBC
                    Using cryptoTransform As ICryptoTransform = Decryptor.CreateDecryptor(keyBytes, s_aesIV)
                        ' The ciphertext is everything after the 8 salt bytes.
                        Using mStream As New MemoryStream(cCmd, 8, cCmd.Length - 8)
                            Using cStream As New CryptoStream(mStream, cryptoTransform, CryptoStreamMode.Read)
                                ' The buffer is longer than the ciphertext, and CBC padding keeps
                                ' the plaintext no longer than the ciphertext, so the plaintext
                                ' fits.
                                Dim gb(cCmd.Length) As Byte
                                Dim i2 As Integer = cStream.Read(gb, 0, gb.Length)
                                result = System.Text.Encoding.UTF8.GetString(gb, 0, i2)
                                cStream.Close()
                            End Using
                            mStream.Close()
                        End Using
                    End Using
                End Using
            End If
        Catch ex As Exception
            ' no action needed
        End Try
        ' A wrong passphrase or corrupted input usually throws during decryption, leaving the
        ' result empty.
        Return result
    End Function


    ''' <summary>
    ''' Hashes a file in 65537-byte reads. The loop's final read returns 0, and Update with length 0
    ''' adds nothing. The result is uppercase hex, unlike DigestHex's lowercase.
    ''' </summary>
    Public Shared Function GetHashForFile(ByVal localFilePath As String) As String
        Dim result As String
        Dim myHash As New EvvaLinHash
        Dim myHashBuffer(65536) As Byte
        Using fs As New FileStream(localFilePath, FileMode.Open, FileAccess.Read, FileShare.Read)
            Dim len As Integer = 0
            Do
                len = fs.Read(myHashBuffer, 0, myHashBuffer.Length)
                myHash.Update(myHashBuffer, CType(len, UInt32))
            Loop While (len <> 0)
            myHash.FinalizeHash()
        End Using
        ' BitConverter writes pairs like "AB-CD"; removing dashes leaves 32 uppercase hex
        ' characters.
        result = BitConverter.ToString(myHash.GetDigestBytes).Replace("-", "")
        Return result
    End Function
End Class
End Namespace
