Option Explicit On
Option Strict On
' Rijndael cipher (on which AES is based)

<Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1819:PropertiesShouldNotReturnArrays")> _
<Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend Class CRijndael
    ''' <summary>
    ''' Key sizes in bytes that EncryptECBData and DecryptECBData accept. EncryptData and
    ''' DecryptData round any other key length up to the next of these sizes, or cut it down to 32
    ''' bytes.
    ''' </summary>
    Private Enum KeyCodeLengthConstants
        AES_128_BITS_BYTES = 16
        AES_192_BITS_BYTES = 24
        AES_256_BITS_BYTES = 32
    End Enum

    ''' <summary>
    ''' Coefficients &amp;H0B, &amp;H0D, &amp;H09, &amp;H0E of the inverse MixColumns row. InvMixCol
    ''' packs them into a word and rotates it, and gentables uses them to build m_rtable.
    ''' </summary>
    Private m_InCo(3) As Byte ' Inverse Mixcolumn matrix values

#Region "Algorithm specific arrays (encrypt)"
    ''' <summary>
    ''' Forward S-box, filled by gentables and indexed by the input byte.
    ''' </summary>
    Dim m_fbsub(255) As Byte
#End Region
#Region "Algorithm specific arrays (decrypt)"
    ''' <summary>
    ''' Inverse S-box, filled in the same gentables loop so that m_rbsub(m_fbsub(x)) = x for every
    ''' byte x.
    ''' </summary>
    Dim m_rbsub(255) As Byte
#End Region
#Region "Algorithm specific arrays (key schedule)"

    ''' <summary>
    ''' Powers of the generator 3 in GF(2^8): m_ptab(i) = 3^i, so m_ptab(255) wraps back to 1.
    ''' </summary>
    Dim m_ptab(255) As Byte
    ''' <summary>
    ''' Discrete logarithms base 3, the inverse of m_ptab on nonzero bytes. m_ltab(0) has no
    ''' meaning, so zero is handled apart: bmul tests for it, and gentables sets the S-box entry for
    ''' 0 directly.
    ''' </summary>
    Dim m_ltab(255) As Byte

#End Region
#Region "Tables"
    ''' <summary>
    ''' Encryption round table: entry i packs 2s, s, s, 3s into b(0)..b(3) for s = m_fbsub(i). The
    ''' other row positions are made by rotating this word, not by keeping separate tables.
    ''' </summary>
    Dim m_ftable(255) As Integer
    ''' <summary>
    ''' Decryption round table: entry i packs 14s, 9s, 13s, 11s into b(0)..b(3) for s = m_rbsub(i).
    ''' </summary>
    Dim m_rtable(255) As Integer
    ''' <summary>
    ''' Round constants 1, 2, 4, and so on, each the xtime of the one before. A 16-byte key uses 10
    ''' of them, 24 bytes use 8, and 32 bytes use 7.
    ''' </summary>
    Dim m_rco(29) As Integer
#End Region
#Region "Parameters"
    Dim m_Nk As Integer     ' no of words in the key
    Dim m_Nb As Integer     ' no of words in a block
    ''' <summary>
    ''' gkey sets this to 6 + max(Nb, Nk). With Nb = 4 that gives 10, 12 or 14 for 16-, 24- or
    ''' 32-byte keys.
    ''' </summary>
    Dim m_Nr As Integer     ' no of rounds, dependent on Nk and Nb
#End Region
#Region "Temporary Work Arrays"

    ''' <summary>
    ''' ShiftRows source columns for encryption. For column j, entries 3j to 3j+2 hold (j+C1),
    ''' (j+C2) and (j+C3) mod Nb, the columns that supply rows 1, 2 and 3. The 24 entries cover Nb
    ''' up to 8.
    ''' </summary>
    Dim m_fi(23) As Byte
    ''' <summary>
    ''' Decryption counterpart: (Nb + j - Ci) mod Nb, so each entry undoes the matching m_fi shift.
    ''' </summary>
    Dim m_ri(23) As Byte


    ''' <summary>
    ''' Expanded encryption key of Nb*(Nr+1) words. The size 120 fits Nb = 8 with Nr = 14.
    ''' EncryptECBData and DecryptECBData pass Nb = 4, so they fill at most 60 words.
    ''' </summary>
    Dim m_fkey(119) As Integer
    ''' <summary>
    ''' Decryption round keys in reverse round order. InvMixCol is applied to all but the first and
    ''' last key, so Decrypt can use the same table form as Encrypt.
    ''' </summary>
    Dim m_rkey(119) As Integer

#End Region

    Private Const BYTE_MASK As Integer = &HFF

    ''' <summary>
    ''' Loads only m_InCo. The tables and key schedule stay empty until gentables and then gkey have
    ''' run, and Encrypt and Decrypt need both.
    ''' </summary>
    Public Sub New()
        m_InCo(0) = 11I    ' for InvMixColumn()
        m_InCo(1) = 13I
        m_InCo(2) = 9I
        m_InCo(3) = 14I

    End Sub

#Region "some utilites for the algorithm"

    ''' <summary>
    ''' Logical right shift of a signed word. The first one-bit shift is followed by clearing the
    ''' sign bit, so the remaining arithmetic shift no longer copies it in. Example for a total
    ''' shift of 8: &amp;H80000000 &gt;&gt; 1 = &amp;HC0000000, masked to &amp;H40000000, then
    ''' shifted 7 more gives &amp;H00800000. It always shifts at least 1 bit.
    ''' </summary>
    Private Function RShift(ByVal lValue As Integer, _
                                 ByVal iShiftBits As Short) As Integer
        lValue >>= 1 ' first one non-extended

        If lValue < 0 Then

            lValue = (lValue And &H7FFFFFFF) ' MAXINT from &H80000000 to &HFFFFFFFF
        End If

        iShiftBits -= 1S            ' bump down by 1
        If iShiftBits > 0 Then      ' then SHR all at once.
            lValue >>= iShiftBits
        End If

        Return lValue

    End Function

    ''' <summary>
    ''' 32-bit rotate left made of a left shift and RShift, for counts 1 to 31. RotateLeft(x, 24)
    ''' equals a rotate right by 8, which InvMixCol and gkey use.
    ''' </summary>
    Private Function RotateLeft(ByVal lValue As Integer, _
                                             ByVal iShiftBits As Short) As Integer

        Return (lValue << iShiftBits) Or (RShift((lValue), 32S - iShiftBits))

    End Function

    Private Function RotateLeftByte(ByVal bytValue As Byte, _
                                                         ByVal bytShiftBits As Byte) As Byte

        Return CByte(CByte(bytValue << (bytShiftBits And 7)) Or _
                     CByte(bytValue >> ((8I - bytShiftBits) And 7)))

    End Function

    ''' <summary>
    ''' Reads b(0) to b(3) as one word in BitConverter byte order, so b(0) is the low byte on
    ''' little-endian platforms. This matches the byte extraction with RShift and And &amp;HFF in
    ''' Encrypt and Decrypt.
    ''' </summary>
    Private Function Pack(ByVal b() As Byte) As Integer
        'Pack bytes into a 32-bit Word
        Return BitConverter.ToInt32(b, 0)
    End Function

    ''' <summary>
    ''' Same as Pack, but from offset k. BitConverter throws if fewer than four bytes remain from k,
    ''' which is one reason the ECB methods pad buffers to whole 16-byte blocks.
    ''' </summary>
    Private Function PackFrom(ByVal b() As Byte, _
                                  ByVal k As Integer) As Integer
        'Pack bytes into a 32-bit Word
        Return BitConverter.ToInt32(b, k)
    End Function

    ''' <summary>
    ''' Replaces b with a new 4-byte array, so the caller's ReDim only sizes a placeholder. ByRef is
    ''' what lets the new array reach the caller.
    ''' </summary>
    Private Sub Unpack(ByVal a As Integer, _
            ByRef b() As Byte)
        'Unpack bytes from a word
        b = BitConverter.GetBytes(a)
    End Sub

    ''' <summary>
    ''' Writes the four bytes of a into b at offset k in place, the inverse of PackFrom.
    ''' </summary>
    Private Sub UnpackFrom(ByVal a As Integer, _
        ByVal b() As Byte, ByVal k As Integer)

        Array.Copy(BitConverter.GetBytes(a), 0, b, k, 4)

    End Sub

    ''' <summary>
    ''' Multiplies by x in GF(2^8): shift left, and if the top bit was set, reduce with &amp;H1B.
    ''' Examples: &amp;H57 gives &amp;HAE, and &amp;H80 gives &amp;H1B.
    ''' </summary>
    Private Function xtime(ByVal a As Byte) As Byte
        Dim b As Byte
        b = 0
        If (a And &H80) <> 0 Then
            b = &H1B
        End If
        a = CByte(CByte(a << 1) Xor b)
        Return a
    End Function

    ''' <summary>
    ''' GF(2^8) product through the log tables. The logs are added mod 255 and the power is looked
    ''' up. A zero factor returns 0 directly, since it has no log. Example: 3·3 has logs 1 + 1 = 2,
    ''' and m_ptab(2) = 5. It needs gentables to have run.
    ''' </summary>
    Private Function bmul(ByVal x As Byte, _
                          ByVal y As Byte) As Byte
        'x.y = AntiLog(Log(x) + Log(y))
        Dim bRtn As Byte
        bRtn = 0
        If x <> 0 AndAlso y <> 0 Then
            bRtn = m_ptab((CInt(m_ltab(x)) + CInt(m_ltab(y))) Mod BYTE_MASK)
        End If


        Return bRtn

    End Function

    ''' <summary>
    ''' Applies the forward S-box to each byte of a word, for the key expansion.
    ''' </summary>
    Private Function SubByte(ByVal a As Integer) As Integer
        Dim b() As Byte
        ReDim b(3)

        Unpack(a, b)
        b(0) = CByte(m_fbsub(b(0)))
        b(1) = CByte(m_fbsub(b(1)))
        b(2) = CByte(m_fbsub(b(2)))
        b(3) = CByte(m_fbsub(b(3)))

        Return Pack(b)

    End Function

    ''' <summary>
    ''' Xor of the byte-wise GF products of two packed words, one row of a matrix times a column.
    ''' The result fits in a byte.
    ''' </summary>
    Private Function product(ByVal x As Integer, ByVal y As Integer) As Integer
        'dot product of two 4-byte arrays
        Dim xb() As Byte
        Dim yb() As Byte
        ReDim xb(3)
        ReDim yb(3)

        Unpack(x, xb)
        Unpack(y, yb)

        Return (bmul(xb(0), yb(0)) Xor bmul(xb(1), _
            yb(1)) Xor bmul(xb(2), yb(2)) Xor _
            bmul(xb(3), yb(3)))

    End Function

    ''' <summary>
    ''' Inverse MixColumns on one column word. Each output byte is the dot product with the
    ''' coefficient row, and the row is rotated one byte (left 24, that is right 8) before each next
    ''' byte. b(3) uses the row 11, 13, 9, 14 in byte order.
    ''' </summary>
    Private Function InvMixCol(ByVal x As Integer) As Integer
        'matrix Multiplication
        Dim ai As Integer
        Dim b() As Byte
        ReDim b(3)

        ai = Pack(m_InCo)

        b(3) = CByte(product(ai, x))
        ai = RotateLeft(ai, 24S)
        b(2) = CByte(product(ai, x))
        ai = RotateLeft(ai, 24S)
        b(1) = CByte(product(ai, x))
        ai = RotateLeft(ai, 24S)
        b(0) = CByte(product(ai, x))

        Return Pack(b)

    End Function

#End Region
    ''' <summary>
    ''' S-box value for a nonzero byte. The inverse comes from the tables as 3^(255 - log x).
    ''' Copying y into the high byte makes the right shifts act as byte rotations for the affine
    ''' step, and 99 (&amp;H63) is the affine constant. x = 0 is not valid here.
    ''' </summary>
    Private Function ByteSub(ByVal x As Byte) As Byte

        Dim y As Integer
        y = m_ptab(CInt(BYTE_MASK - m_ltab(x)))        'multiplicative inverse
        y = (y << 8) Or y
        'affine transformation and adding
        Return CByte(BYTE_MASK And (99I Xor y Xor (y >> 7) Xor (y >> 6) Xor _
            (y >> 5) Xor (y >> 4)))

    End Function

    ''' <summary>
    ''' Builds every lookup table from scratch. The power and log tables come first, because
    ''' ByteSub, bmul and both round tables depend on them; then the S-boxes, the round constants
    ''' and the round tables follow. Nothing here depends on the key, yet the ECB methods call it on
    ''' every call.
    ''' </summary>
    Public Sub gentables()
        ' generate tables
        Dim i As Integer
        Dim y As Byte
        Dim b(3) As Byte
        ' use 3 as primitive root to generate power and log tables
        m_ltab(0) = 0
        m_ptab(0) = 1

        m_ltab(1) = 0
        m_ptab(1) = 3

        m_ltab(3) = 1
        ' Each power is the previous one times 3, computed as p Xor xtime(p), because 3p = 2p + p.
        For i = 2 To &HFF
            m_ptab(i) = CByte(m_ptab(i - 1) Xor xtime(m_ptab(i - 1)))
            m_ltab(m_ptab(i)) = CByte(i)
        Next i
        ' affine transformation:- each bit is xored with itself shifted one bit
        ' note the latter is actually a ROTATE, not a shift
        m_fbsub(0) = &H63

        ' Zero has no inverse, so its S-box pair (0 to &H63) is set here and the loop below starts
        ' at 1.
        m_rbsub(&H63) = 0

        For i = &H1 To &HFF
            y = CByte(i)
            y = ByteSub(y)
            m_fbsub(i) = y
            m_rbsub(y) = CByte(i)
        Next i

        y = &H1
        ' 30 constants doubling in GF(2^8): 1, 2, 4, ..., &H80, &H1B, &H36, and so on.
        For i = &H0 To &H1D
            m_rco(i) = y
            y = xtime(y)
        Next i

        'calculate forward and reverse tables
        For i = &H0 To &HFF
            y = m_fbsub(i)
            b(3) = CByte(y Xor xtime(y))
            b(2) = y
            b(1) = y
            b(0) = xtime(y)
            m_ftable(i) = Pack(b)

            y = m_rbsub(i)
            b(3) = bmul(m_InCo(0), y)
            b(2) = bmul(m_InCo(1), y)
            b(1) = bmul(m_InCo(2), y)
            b(0) = bmul(m_InCo(3), y)
            m_rtable(i) = Pack(b)

        Next i

    End Sub

    ''' <summary>
    ''' Key expansion for an Nb-word block and an Nk-word key read from KEY at byte 0, so KEY needs
    ''' at least 4*Nk bytes. It sets Nr, both shift maps and both round-key arrays. It must run
    ''' after gentables and before Encrypt or Decrypt.
    ''' </summary>
    Public Sub gkey(ByVal nb As Integer, _
                    ByVal nk As Integer, _
                    ByVal KEY() As Byte)


        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim m As Integer
        Dim N As Integer
        Dim C1 As Integer
        Dim C2 As Integer
        Dim C3 As Integer

        m_Nb = nb
        m_Nk = nk

        ' Example: Nb = 4 and Nk = 6 give Nr = 12 and N = 4*13 = 52 round-key words.
        If m_Nb >= m_Nk Then
            m_Nr = 6 + m_Nb
        Else
            m_Nr = 6 + m_Nk
        End If

        ' Row shift offsets are 1, 2, 3 for blocks under 8 words, and 1, 3, 4 for 8-word blocks.
        C1 = 1I
        If m_Nb < 8S Then
            C2 = 2I
            C3 = 3I
        Else
            C2 = 3I
            C3 = 4I
        End If

        For j = 0 To nb - 1S
            m = j * 3S
            m_fi(m) = CByte((j + C1) Mod nb)
            m_fi(m + 1S) = CByte((j + C2) Mod nb)
            m_fi(m + 2S) = CByte((j + C3) Mod nb)
            m_ri(m) = CByte((nb + j - C1) Mod nb)
            m_ri(m + 1S) = CByte((nb + j - C2) Mod nb)
            m_ri(m + 2S) = CByte((nb + j - C3) Mod nb)
        Next j

        N = m_Nb * (m_Nr + 1I)

        k = 0I
        For i = 0I To m_Nk - 1I
            m_fkey(i) = PackFrom(KEY, k)
            k += 4I
        Next i
        j = m_Nk
        k = 0I

        ' Each pass fills up to Nk words. The first word mixes in the rotated, substituted
        ' previous word and the next round constant. The others Xor the word Nk back with the word
        ' just before. Every inner loop stops at N, so the last group doesn't run past the
        ' schedule.
        Do While j < N

            m_fkey(j) = m_fkey(j - m_Nk) Xor _
                       SubByte(RotateLeft(m_fkey(j - 1I), 24S)) Xor _
                                                      m_rco(k)

            If m_Nk <= 6I Then
                i = 1I
                Do While i < m_Nk And i + j < N
                    m_fkey(i + j) = m_fkey(i + j - m_Nk) Xor _
                                          m_fkey(i + j - 1I)
                    i += 1I
                Loop
            Else
                i = 1I
                Do While i < 4I And i + j < N
                    m_fkey(i + j) = m_fkey(i + j - m_Nk) Xor _
                                                   m_fkey(i + j - 1I)
                    i += 1I
                Loop

                ' Keys over six words take an extra S-box step, with no rotation and no constant,
                ' on the fifth word of each group.
                If j + 4 < N Then    ' temporary work around for empty For loop Body in .Net version
                    m_fkey(j + 4I) = m_fkey(j + 4I - m_Nk) Xor _
                                SubByte(m_fkey(j + 3I))
                End If

                i = 5I
                Do While i < m_Nk And i + j < N
                    m_fkey(i + j) = m_fkey(i + j - m_Nk) Xor _
                                   m_fkey(i + j - 1I)
                    i += 1I
                Loop
            End If
            j += m_Nk

            k += 1I
        Loop

        ' now for the expanded decrypt key, reverse the order of the encrypt key

        For j = 0 To m_Nb - 1S
            ' The initial encryption key (words 0 to Nb-1) goes unchanged to the last slot, which
            ' Decrypt's final round uses.
            m_rkey(j + N - nb) = m_fkey(j)
        Next j

        ' The middle round keys go in reverse round order with InvMixCol applied. Example with Nb
        ' = 4 and N = 44: m_fkey words 4 to 7 land in m_rkey 36 to 39.
        i = m_Nb
        Do While i < N - m_Nb

            k = N - m_Nb - i
            For j = 0 To m_Nb - 1S
                m_rkey(k + j) = InvMixCol(m_fkey(i + j))
            Next j

            i += m_Nb
        Loop

        For j = N - m_Nb To N - 1
            ' now copy the last Nb words to the front
            m_rkey(j - N + m_Nb) = m_fkey(j)
        Next j

    End Sub

    ''' <summary>
    ''' Encrypts one Nb-word block in place at iOffset. It applies the initial round key, then Nr-1
    ''' table rounds, then a final round without MixColumns. sa holds 8 words, enough for Nb up to
    ''' 8.
    ''' </summary>
    Public Sub Encrypt(ByVal bBuffer() As Byte, _
                       ByVal iOffset As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim N As Integer

        Dim sa(7) As Integer
        Dim sb() As Integer
        Dim temp() As Integer

        i = 0I
        j = iOffset
        Do While i < m_Nb
            sa(i) = PackFrom(bBuffer, j)
            sa(i) = (sa(i) Xor m_fkey(i))
            j += 4I
            i += 1I
        Loop

        ' N walks through m_fkey. It starts at Nb because words 0 to Nb-1 were used by the initial
        ' Xor.
        N = m_Nb
        ' The clone gives sb its own array, so each round writes one buffer while reading the
        ' other.
        sb = CType(sa.Clone(), Integer())
        For i = 1I To m_Nr - 1I

            k = 0I
            For j = 0I To m_Nb - 1S
                ' Byte r of output column j comes from column m_fi(3j + r - 1), which is the
                ' ShiftRows step. That column's m_ftable word, rotated left by 8r, adds the
                ' MixColumns column for row r. One lookup per byte therefore does SubBytes,
                ' ShiftRows and MixColumns. For Nb = 4 and j = 0, rows 1, 2 and 3 come from
                ' columns 1, 2 and 3.
                sb(j) = m_fkey(N) Xor _
                            m_ftable(sa(j) And &HFF) Xor _
                            RotateLeft(m_ftable(RShift(sa(CInt(m_fi(k))), 8S) _
                                              And &HFF), 8S) Xor _
                            RotateLeft(m_ftable(RShift(sa(CInt(m_fi(k + 1S))), 16S) _
                                              And &HFF), 16S) Xor _
                            RotateLeft(m_ftable(RShift(sa(CInt(m_fi(k + 2S))), 24S) _
                                               And &HFF), 24S)
                k += 3I
                N += 1I

            Next j
            temp = sa
            sa = sb
            sb = temp

        Next i

        k = 0I
        For j = 0I To m_Nb - 1S
            ' Last round: plain S-box bytes rotated into their row positions, with no MixColumns.
            ' The result is left in sb.
            sb(j) = m_fkey(N) Xor _
                         CInt(m_fbsub(sa(j) And &HFF)) Xor _
                         RotateLeft(CInt(m_fbsub(RShift(sa(CInt(m_fi(k))), 8S) _
                                        And &HFF)), 8S) Xor _
                         RotateLeft(CInt(m_fbsub(RShift(sa(CInt(m_fi(k + 1S))), 16S) _
                                                       And &HFF)), 16S) Xor _
                         RotateLeft(CInt(m_fbsub(RShift(sa(CInt(m_fi(k + 2S))), 24S) _
                                                       And &HFF)), 24S)
            k += 3I
            N += 1I
        Next j

        ' Writes the block back over the input bytes and zeroes both working arrays.
        j = iOffset
        For i = 0I To m_Nb - 1S
            UnpackFrom(sb(i), bBuffer, j)
            j += 4I
            sa(i) = 0I                 ' clean up 
            sb(i) = 0I
        Next i

    End Sub

    ''' <summary>
    ''' Inverse of Encrypt, using m_rkey, m_rtable, m_rbsub and the m_ri shift map in the same
    ''' structure. gentables and gkey must first run with the same key.
    ''' </summary>
    Public Sub Decrypt(ByVal bBuffer() As Byte, _
                       ByVal iOffset As Integer)
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim N As Integer

        Dim sa(7) As Integer
        Dim sb() As Integer
        Dim temp() As Integer

        i = 0I
        j = iOffset
        Do While i < m_Nb
            sa(i) = PackFrom(bBuffer, j)
            j += 4I
            sa(i) = (sa(i) Xor m_rkey(i))

            i += 1I
        Loop

        N = m_Nb
        sb = CType(sa.Clone(), Integer())

        For i = 1I To m_Nr - 1I

            k = 0I
            For j = 0I To m_Nb - 1S
                sb(j) = m_rkey(N) Xor _
                            m_rtable(sa(j) And &HFF) Xor _
                            RotateLeft(m_rtable(RShift(sa(CInt(m_ri(k))), 8S) _
                                          And &HFF), 8S) Xor _
                            RotateLeft(m_rtable(RShift(sa(CInt(m_ri(k + 1S))), 16S) _
                                          And &HFF), 16S) Xor _
                            RotateLeft(m_rtable(RShift(sa(CInt(m_ri(k + 2S))), 24S) _
                                          And &HFF), 24S)
                k += 3I
                N += 1I

            Next j
            temp = sa
            sa = sb
            sb = temp

        Next i

        k = 0I
        For j = 0I To m_Nb - 1S
            ' Last round: inverse S-box only, with no inverse MixColumns.
            sb(j) = m_rkey(N) Xor _
                         CInt(m_rbsub(sa(j) And &HFF)) Xor _
                         RotateLeft(CInt(m_rbsub(RShift(sa(CInt(m_ri(k))), 8S) _
                                        And &HFF)), 8S) Xor _
                         RotateLeft(CInt(m_rbsub(RShift(sa(CInt(m_ri(k + 1S))), 16S) _
                                        And &HFF)), 16S) Xor _
                         RotateLeft(CInt(m_rbsub(RShift(sa(CInt(m_ri(k + 2S))), 24S) _
                                        And &HFF)), 24S)
            k += 3I
            N += 1I
        Next j

        j = iOffset
        For i = 0I To m_Nb - 1S
            UnpackFrom(sb(i), bBuffer, j)

            j += 4I
            sa(i) = 0I
            sb(i) = 0I
        Next i

    End Sub

    ''' <summary>
    ''' Puts a 4-byte length header before the plaintext, then ECB-encrypts with the key fitted to
    ''' 16, 24 or 32 bytes. Returns Nothing if either argument is Nothing. Example: a 5-byte
    ''' plaintext becomes 9 bytes, which is padded to one 16-byte block.
    ''' </summary>
    Public Function EncryptData(ByVal bPlainDatas() As Byte, _
                                ByVal bKeyCodes() As Byte) As Byte()

        Dim bEncryptData() As Byte = Nothing

        If bPlainDatas IsNot Nothing AndAlso bKeyCodes IsNot Nothing Then

            Dim iBlockLength As Integer
            Dim bCopyData() As Byte
            Dim iLength As Integer
            Const iHeaderLength As Integer = 4I

            iBlockLength = bKeyCodes.Length()

            ' Example: a 20-byte key becomes 24 bytes, and a 40-byte key becomes 32.
            If iBlockLength <= CInt(KeyCodeLengthConstants.AES_128_BITS_BYTES) Then
                iBlockLength = CInt(KeyCodeLengthConstants.AES_128_BITS_BYTES)
            ElseIf iBlockLength <= CInt(KeyCodeLengthConstants.AES_192_BITS_BYTES) Then
                iBlockLength = CInt(KeyCodeLengthConstants.AES_192_BITS_BYTES)
            Else
                iBlockLength = CInt(KeyCodeLengthConstants.AES_256_BITS_BYTES)
            End If

            If iBlockLength <> bKeyCodes.Length() Then
                ' ReDim Preserve makes a new array, zero-padding a short key or truncating a long
                ' one. The caller's key array is left as it was.
                ReDim Preserve bKeyCodes(iBlockLength - 1I)
            End If

            iLength = bPlainDatas.Length()
            ' The length goes in BitConverter byte order, and DecryptData reads it back the same
            ' way.
            bCopyData = BitConverter.GetBytes(iLength)
            ReDim Preserve bCopyData(iLength + iHeaderLength - 1)
            Array.Copy(bPlainDatas, 0I, bCopyData, iHeaderLength, iLength)
            bEncryptData = EncryptECBData(bCopyData, bKeyCodes)
        End If

        Return bEncryptData
    End Function

    ''' <summary>
    ''' ECB over 16-byte blocks. Returns Nothing unless the key is exactly 16, 24 or 32 bytes and
    ''' the buffer is not Nothing. A length that isn't a multiple of 16 is zero-padded, and an empty
    ''' buffer yields an empty array.
    ''' </summary>
    Public Function EncryptECBData(ByVal bBuffer() As Byte, _
                                   ByVal bKeyCodes() As Byte) As Byte()

        Dim bEncryptData() As Byte = Nothing
        Dim iKeyLength As Integer
        Dim iBlockNum As Integer
        Dim iBlockOffset As Integer
        Dim iBufferLength As Integer
        Const iBlockLength As Integer = 16I ' the AES block is 16 bytes whatever the key length

        If bKeyCodes IsNot Nothing Then

            iKeyLength = bKeyCodes.Length()
            If KeyCodeLengthConstants.AES_128_BITS_BYTES = iKeyLength OrElse _
               KeyCodeLengthConstants.AES_192_BITS_BYTES = iKeyLength OrElse _
               KeyCodeLengthConstants.AES_256_BITS_BYTES = iKeyLength Then

                If bBuffer IsNot Nothing Then

                    ' Ceiling of the length over 16. Example: 17 bytes gives Int(32 / 16) = 2
                    ' blocks, so 32 bytes.
                    iBlockNum = CInt(Int((bBuffer.Length() + (iBlockLength - 1I)) / iBlockLength))

                    iBufferLength = iBlockLength * iBlockNum

                    If iBufferLength <> bBuffer.Length() Then
                        'if the length must increase, set buffer to zero
                        ReDim Preserve bBuffer(iBufferLength - 1I)
                    End If

                    ' The tables and key schedule are instance fields, rebuilt and overwritten by
                    ' each call.
                    gentables()
                    ' The key length shifted right by 2 is Nk in words: 4, 6 or 8. The block size
                    ' stays at 4 words.
                    gkey(4, iKeyLength >> 2, bKeyCodes)
                    ' Encrypting a clone leaves the caller's buffer untouched, even when no
                    ' padding was needed.
                    bEncryptData = CType(bBuffer.Clone(), Byte())

                    For iBlockOffset = 0 To (iBufferLength - 1I) Step iBlockLength

                        Encrypt(bEncryptData, iBlockOffset)

                    Next
                End If

            End If
        End If

        Return bEncryptData

    End Function

    ''' <summary>
    ''' Reverses EncryptData: it ECB-decrypts, reads the length header and returns that many bytes
    ''' after it. Returns Nothing if an argument is Nothing, the ciphertext is empty, or the header
    ''' is negative or larger than the ciphertext allows.
    ''' </summary>
    Public Function DecryptData(ByVal bCipherDatas() As Byte, _
                                    ByVal bKeyCodes() As Byte) As Byte()

        Dim bDecryptData() As Byte = Nothing

        If bCipherDatas IsNot Nothing AndAlso bKeyCodes IsNot Nothing Then

            Dim bData() As Byte
            Dim iBlockLength As Integer
            Dim iBufferLength As Integer

            iBlockLength = bKeyCodes.Length()

            If iBlockLength <= CInt(KeyCodeLengthConstants.AES_128_BITS_BYTES) Then
                iBlockLength = CInt(KeyCodeLengthConstants.AES_128_BITS_BYTES)
            ElseIf iBlockLength <= CInt(KeyCodeLengthConstants.AES_192_BITS_BYTES) Then
                iBlockLength = CInt(KeyCodeLengthConstants.AES_192_BITS_BYTES)
            Else
                iBlockLength = CInt(KeyCodeLengthConstants.AES_256_BITS_BYTES)
            End If

            If iBlockLength <> bKeyCodes.Length() Then
                ReDim Preserve bKeyCodes(iBlockLength - 1I)
            End If

            bData = DecryptECBData(bCipherDatas, bKeyCodes)

            iBufferLength = -1I ' no length header in an empty ciphertext
            If 4 <= bData.Length() Then iBufferLength = BitConverter.ToInt32(bData, 0I)

            ' Example: a 16-byte ciphertext with header 5 passes (16 >= 9) and yields bytes 4 to
            ' 8. A header of 0 yields an empty array.
            If iBufferLength >= 0 AndAlso bCipherDatas.Length() >= (4 + iBufferLength) Then
                ReDim bDecryptData(iBufferLength - 1I)
                Array.Copy(bData, 4, bDecryptData, 0, iBufferLength)
            End If

        End If

        Return bDecryptData


    End Function

    ''' <summary>
    ''' Same key check and padding as EncryptECBData, running Decrypt over each 16-byte block of a
    ''' copy.
    ''' </summary>
    Public Function DecryptECBData(ByVal bBuffer() As Byte, _
                                        ByVal bKeyCodes() As Byte) As Byte()

        Dim bDecryptData() As Byte = Nothing

        Dim iKeyLength As Integer
        Dim iBlockNum As Integer
        Dim iBufferLength As Integer
        Dim iBlockOffset As Integer
        Const iBlockLength As Integer = 16I ' the AES block is 16 bytes whatever the key length

        If bKeyCodes IsNot Nothing Then

            iKeyLength = bKeyCodes.Length()

            If KeyCodeLengthConstants.AES_128_BITS_BYTES = iKeyLength OrElse _
               KeyCodeLengthConstants.AES_192_BITS_BYTES = iKeyLength OrElse _
               KeyCodeLengthConstants.AES_256_BITS_BYTES = iKeyLength Then

                If bBuffer IsNot Nothing Then
                    'get block count
                    iBlockNum = CInt(Int((bBuffer.Length() + (iBlockLength - 1I)) / iBlockLength))

                    'length must be whole number of block size
                    iBufferLength = iBlockLength * iBlockNum

                    'reset buffer if different
                    If iBufferLength <> bBuffer.Length() Then
                        'if the length must increase, set buffer to zero
                        ReDim Preserve bBuffer(iBufferLength - 1I)
                    End If

                    gentables()
                    gkey(4, iKeyLength >> 2, bKeyCodes)
                    bDecryptData = CType(bBuffer.Clone(), Byte())

                    For iBlockOffset = 0 To (iBufferLength - 1I) Step iBlockLength

                        Decrypt(bDecryptData, iBlockOffset)

                    Next

                Else
                    'if the length must initialze, set buffer to zero
                    iBufferLength = iKeyLength
                    ReDim bBuffer(iBufferLength - 1I)
                End If
            End If

        End If

        Return bDecryptData

    End Function

End Class
