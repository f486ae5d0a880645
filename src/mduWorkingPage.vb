' Shared constants and helpers: version strings, comma-separated group lists that callers can
' split on commas, table sizes and error texts, plus three string routines. PackageGPSNMEACode
' builds a "$...*hh<CR><LF>" sentence whose two hex digits are the XOR of the characters between
' "$" and "*". UnPackageGPSNMEAString checks that same sum on received bytes and returns the
' comma-separated fields. StringFixSize pads a string through one of four fill helpers and trims
' it to a fixed width.
Option Strict On
Option Explicit On

Module mduWorkingPage

    Public Const def_ToolVersion_Old As String = "TYAT01" & ".0000"
    Public Const def_ToolVersion As String = "TCJB01" & ".0000"

    '搜尋主項目的群組名稱
    Public Const gszMainGroupName As String = "Command,DnloadCFG,UploadCFG,SetData,GetData"

    '搜尋子項目 - Command之所有子項目的群組名稱
    Public Const gszCommandSubGroupName As String = "Attach,STS,RST,QLincs,SRdy,QID,VPGM,VMAP,VSND,SSup,SSecu1,SSecu2,SLicn,SALicn,FErs,FNull"
    '搜尋子項目 - DnloadConfig之所有子項目的群組名稱
    Public Const gszDownloadConfigSubGroupName As String = "1.LicnDate,2.UnitID,3.UserOpt"
    '搜尋子項目 - UploadConfig之所有子項目的群組名稱
    Public Const gszUploadConfigSubGroupName As String = "8.LicnDate,9.UnitID,A.UserOpt"
    '搜尋子項目 - DnloadData之所有子項目的群組名稱
    Public Const gszDownloadDataSubGroupName As String = "1.PGM,2.RAM,3.EEP,4.Flash"
    '搜尋子項目 - UploadData之所有子項目的群組名稱
    Public Const gszUploadDataSubGroupName As String = "5.PGM,6.RAM,7.EEP,8.Flash"


#Region "Checksum"
    Public Const gcIntelSumInit As Byte = 1
    Public Const gcSetUnitSecurityCodeSize As Byte = 4
    Public Const gcSecurityTableSize As Int32 = 16
    Public Const gcForceNullDataSize As Int32 = 64
    Public Const gcFrameHeadRandomTableSize As Int32 = 256
    Public Const gcLicenseDateTableSize_New As Int32 = 4
    Public Const gcLicenseDateTableSize_Old As Int32 = 5

#End Region

#Region "Error Msg Handle"
    Public Const gszDeviceFlashEraseError As String = "*** Device Flash ROM Erase error ***"
    Public Const gszDeviceTimeoutMessage As String = "*** Time Out error ***"
    Public Const gszDeviceAbnormalMessage As String = "*** Abnormal response ***"
    Public Const gszCRCSumErrorMessage As String = "*** Link Frame Sum Error ***"

    Public Function PackageGPSNMEACode(ByVal vString As String) As Byte()
        Dim i As Int32
        Dim lbyXOrSum As Byte
        Dim lStringArray() As String
        Dim lStripString As String
        '*** Package Signal Source Data(Ex:$PGRMT,LS,....,*03<CR><LF>) ***
        Dim lbyReturnCode() As Byte

        ' Only text before the first "*" and after the last "$" is kept, so any old checksum or
        ' extra leading "$" in the input is dropped before a new sum is built.
        lStringArray = Split(vString, "*")
        lStripString = lStringArray(0)
        lStripString = Trim(lStripString)
        lStringArray = Split(lStripString, "$")
        lStripString = "$" & lStringArray(lStringArray.GetUpperBound(0))
        ' "55" only reserves the two digit positions, which are overwritten below.
        lStripString &= "*55" & vbCrLf

        ReDim lbyReturnCode(lStripString.Length - 1)

        For i = 0 To lbyReturnCode.GetUpperBound(0)
            lbyReturnCode(i) = CByte(Asc(Mid(lStripString, (i + 1), 1)))
        Next

        lbyXOrSum = 0
        ' For "$ABC*55<CR><LF>" the upper bound is 8, so indices 1 to 3 (A, B, C) are summed: this
        ' skips "$" and the five trailing characters "*", two digits, CR and LF.
        For i = 1 To (lbyReturnCode.GetUpperBound(0) - 5)
            lbyXOrSum = lbyXOrSum Xor lbyReturnCode(i)
        Next

        ' The upper-3 and upper-2 slots are the two reserved digits; a sum of &H3C becomes "3"
        ' then "C", and a sum of 3 becomes "0" then "3".
        lbyReturnCode(lbyReturnCode.GetUpperBound(0) - 3) = CByte(Asc(Hex$(CByte(lbyXOrSum \ &H10))))
        lbyReturnCode(lbyReturnCode.GetUpperBound(0) - 2) = CByte(Asc(Hex$(CByte(lbyXOrSum Mod &H10))))

        PackageGPSNMEACode = lbyReturnCode

    End Function

    Public Function UnPackageGPSNMEAString(ByRef vByteArray() As Byte) As String()
        Dim i As Int32
        Dim lXOrSum As Byte
        Dim lReturnCode() As String = Nothing
        Dim lStringValue As String = Nothing
        '*** Unpackage NMEA String ***
        If (ByteArrayLength(vByteArray) > 4) Then
            If (vByteArray(0) = Asc("$")) Then
                lXOrSum = 0
                '*** Make Error Check ***
                For i = 1 To (vByteArray.GetUpperBound(0))
                    If (vByteArray(i) = Asc("*")) Then
                        i += 1
                        ' Subtracting the two hex digits from the running XOR, wrapped to 8 bits,
                        ' leaves zero only when they equal it.
                        lXOrSum = CByte((CInt(lXOrSum) - CByte(CByte("&H" & Chr(vByteArray(i))) * &H10)) And &HFF)
                        i += 1
                        lXOrSum = CByte((CInt(lXOrSum) - CByte("&H" & Chr(vByteArray(i)))) And &HFF)
                        If (lXOrSum = 0) Then
                            ' The split fields hold no "$", so the first element is the sentence
                            ' name, such as "PGRMT".
                            lReturnCode = Split(lStringValue, ",")
                        End If
                        Exit For
                    End If
                    lStringValue &= Chr(vByteArray(i))
                    lXOrSum = lXOrSum Xor vByteArray(i)
                Next
            End If
        End If
        Return lReturnCode
    End Function


    Public Function StringFixSize(ByVal cString As String, ByVal vSize As Int32, Optional ByVal vFillSpaceFlag As Boolean = False, Optional ByVal vLeadDirectFlag As Boolean = True) As String


        Dim lFillSizeString As String


        ' Lead flags pad on the left and post flags on the right; space flags pick spaces instead
        ' of zeros.
        If vLeadDirectFlag Then
            If vFillSpaceFlag Then
                lFillSizeString = FillLeadSpace(cString, vSize)
            Else
                lFillSizeString = FillLeadZero(cString, vSize)
            End If
        Else
            If vFillSpaceFlag Then
                lFillSizeString = FillPostSpace(cString, vSize)
            Else
                lFillSizeString = FillPostZero(cString, vSize)
            End If
        End If

        ' Only the last vSize characters of the padded string are kept, so a 7-character result
        ' with vSize 4 keeps characters 4 to 7 and loses the leftmost ones.
        StringFixSize = Mid(lFillSizeString, Len(lFillSizeString) - vSize + 1, vSize)

    End Function

#End Region

End Module
