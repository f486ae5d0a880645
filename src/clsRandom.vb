''' <summary>
''' Creates per-session random tables and uses the security table to scramble or unscramble link
''' frames. The constructor fills the random table, the security table and the ForceNull bytes
''' through the overridden NextBytes. It ends the security table with a checksum in its last two
''' bytes and picks a start index into the random table. SecurityCODEC XORs every byte after the
''' first with a key stream chosen by that first byte, so applying it twice with the same table
''' restores the input.
''' </summary>
Friend Class clsRandom
    Inherits System.Random
    Private mbytRandomInex As Byte
    Private mbytForceNullBytes(gcForceNullDataSize - 1) As Byte
    Private mbytRandomBytes(gcFrameHeadRandomTableSize - 1) As Byte
    Private mLinkSecurityCodeTable(gcSecurityTableSize - 1) As Byte
    Public Sub New()
        ' The seed only affects members still served by the base generator, such as the Next call
        ' that picks the start index.
        MyBase.New(Now.Second)
        '----------------------------------------
        '產生隨機數字表格
        Me.NextBytes(mbytRandomBytes)
        '----------------------------------------
        '產生密碼表格
        Me.NextBytes(mLinkSecurityCodeTable)
        '密碼表格校檢碼
        Dim dtstCRC As stCRC16
        ' The checksum of the leading bytes goes into the last two slots, high byte first.
        dtstCRC = GetCRCSum(mLinkSecurityCodeTable, 0, ByteArrayLength(mLinkSecurityCodeTable) - 2)
        mLinkSecurityCodeTable(mLinkSecurityCodeTable.GetUpperBound(0) - 1) = dtstCRC.mCRCSum16Hi
        mLinkSecurityCodeTable(mLinkSecurityCodeTable.GetUpperBound(0)) = dtstCRC.mCRCSum16Low

        '----------------------------------------
        Me.NextBytes(mbytForceNullBytes)
        ' Next returns 0 to 255, so the result always fits the Byte field.
        mbytRandomInex = Me.Next(0, gcFrameHeadRandomTableSize)
    End Sub

    ' The tables are drawn from the system's cryptographic generator, not from the seeded one,
    ' so a session's security table cannot be foretold.
    Public Overrides Sub NextBytes(ByVal buffer() As Byte)
        Using vRNG As New System.Security.Cryptography.RNGCryptoServiceProvider
            vRNG.GetBytes(buffer)
        End Using
    End Sub

    Public ReadOnly Property SecurityTable() As Byte()
        Get
            SecurityTable = mLinkSecurityCodeTable
        End Get
    End Property

    Public ReadOnly Property RandomBytes() As Byte()
        Get
            RandomBytes = mbytRandomBytes
        End Get
    End Property

    Public Property RandomInex() As Byte
        Get
            RandomInex = mbytRandomInex
        End Get
        Set(ByVal Value As Byte)
            mbytRandomInex = Value
        End Set
    End Property

    Public Function CurrentRandomByteData(ByRef vIndex As Byte) As Byte
        CurrentRandomByteData = mbytRandomBytes(vIndex)
    End Function

    Public Function SecurityCODEC(ByRef puchMsg() As Byte, Optional ByVal vLen As Integer = -1) As Byte()
        Dim i As Integer
        Dim temp As Object
        Dim RetBytes() As Byte = Nothing

        On Error GoTo PROC_ERR

        If ByteArrayLength(puchMsg) > 0 Then
            ReDim RetBytes(puchMsg.GetUpperBound(0))

            temp = puchMsg(0)
            temp = SwapByteNibble(temp) Xor temp
            ' When SwapByteNibble of the head byte equals the head byte, a rolling key that starts
            ' at the head byte is used; otherwise the key comes from the security table.
            If temp = 0 Then
                temp = puchMsg(0)
                For i = 1 To puchMsg.GetUpperBound(0)
                    RetBytes(i) = puchMsg(i) Xor temp
                    temp = (SwapByteNibble(temp) + 1) And &HFF
                Next i
                RetBytes(0) = puchMsg(0)
            Else
                ' The table index starts at the head byte XOR its high nibble and is kept to 0-15
                ' with wraparound: head &H5A gives &H5F, so bytes 1, 2 and 3 use entries 15, 0 and
                ' 1.
                temp = puchMsg(0) Xor (puchMsg(0) \ 16)
                For i = 1 To puchMsg.GetUpperBound(0)
                    temp = temp And 15
                    RetBytes(i) = puchMsg(i) Xor mLinkSecurityCodeTable(temp)
                    temp = temp + 1
                Next i
                RetBytes(0) = puchMsg(0)
            End If
        End If
        Return RetBytes

PROC_ERR:
        MsgBox("程式運作異常<SecurityCODEC> : " & Err.Description, MsgBoxStyle.Critical)
        SecurityCODEC = RetBytes
    End Function
End Class
