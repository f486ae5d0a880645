Option Strict On
Option Explicit On
Option Compare Binary

Module mduFlashDownloadModule

    Enum StringMaxSize
        VersionMaxSize = 8                  '版本名稱最大長度
        ToolVersionMaxSize = 12             '軟體版本名稱最大長度
        UnitIDMaxSize = 10                  '機器號碼最大長度
    End Enum

    Enum LocalConstantDefine
        ''' <summary>
        ''' This matches the 0 to 255 bounds below, one entry per byte value.
        ''' </summary>
        DataMatrixSize = 256                'Encode/Decode table total size
        ''' <summary>
        ''' 16384 bytes is 16 KB.
        ''' </summary>
        c_ChunkSize = 16384                 'for 16k,32k mode
        ArrayMatrixLowerBoundary = 0        'Encoder/Decoder Matrix Array Size
        ArrayMatrixUpperBoundary = 255      'Encoder/Decoder Matrix Array Size
        ''' <summary>
        ''' The new header is 4 bytes longer than the old one (279 - 275).
        ''' </summary>
        GDFHStructureSize_Old = 275      'Global Defined File Header Structure Total Length
        GDFHStructureSize_New = 279      'Global Defined File Header Structure Total Length
    End Enum

    '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\檔案結構定義:Start\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\
    Public Structure udtDownloadUnit
        ''' <summary>
        ''' Size is a separate field, and nothing here ties it to the length of Data.
        ''' </summary>
        Public Data() As Byte
        Public Address As Integer
        Public Size As Integer
    End Structure

    Public Structure FileGDFH

        Public m_GDFHStructureSize As Integer
        Public m_FlashDataVersion As String
        Public m_SupportedToolVersion As String
        Public m_SupportUnitVersion As String
        Public m_UserIDArrayTotalBlocks As Integer
        Public m_UserUnitIDSize As Byte
        Public m_TotalUserUnitID As Integer
        Public m_DataMatrixEncoderArray() As Integer
        Public m_DataMatrixDecoderArray() As Integer
        Public m_EEP_FlashBlockSize As Integer
        Public m_EEPROMParameterDataSize As Integer
        Public m_FlashDataSize As Integer
        ''' <summary>
        ''' The array CRC is kept as separate high and low bytes.
        ''' </summary>
        Public m_ArrayCRC_Hi As Byte
        Public m_ArrayCRC_Low As Byte

    End Structure

    ''' <summary>
    ''' Several members share a value (128 and 2). Enum.ToString may therefore report a different
    ''' member's name, so compare values rather than names.
    ''' </summary>
    Public Enum FlashRomConst
        ''' <summary>
        ''' Together with the 128-byte size below, the parameter block ends at EEPROM byte 255 (128
        ''' + 128 - 1).
        ''' </summary>
        gc_FlashParameterLocationAtEEPROM = 128                     ' Flash ROM 資料表示的 EEPROM 位置
        DEF_FlasfParameterSize = 128 '

        gc_EEPROMAddressSize = 1                                    'per 1 byte address
        ' 250 ~ 7EFh = used
        ' 7F0 ~ 7FFh Size = 1E0 = 480（16*30)
        gc_ToolVersionSize = 500
        ' FlashRomVersion(12Bytes) + DownLoadUnitSize(1418 Blocks * 4 Bytes) + 
        ' EEPROM_DownLoadUnitSize(32 Blocks * 4 Bytes) + FlashROMLicenseDateTable(4Bytes) + 
        ' FlashByteAddress(3) + ShortAddress(2) + FlashSectionDataSize(2) +     '內容共 30 組 , 每組為 5 組 byte 的資料值
        'FlashIntelSum(2) + FlashUnitSum(2) + CRC_Hi + CRC_Low = 240 Bytes
        ' 剩餘 240 Bytes 可用
        gc_FlashRomVersionSize = 12

        gc_FlashROMAddressSize = 3                                  'Address 傳輸 3 Bytes
        gc_FlashROMShortAddressSize = 2                             'Address 傳輸 2 Bytes
        gc_FlashVoiceSectionDataSize = 2                            'Voice Section Size
        gc_TestVoicePhase17TotalSection = 2                         'DEF_TestVoicePhase17TotalSection
        gc_EEPROM_DownLoadUnitSize = 64                             'Download Data for EEPROM Unit Size
        ''' <summary>
        ''' The FlashROM unit is 256 bytes in the new layout and 224 in the old one. The EEPROM unit
        ''' is 64 bytes.
        ''' </summary>
        gc_DownLoadUnitSize_New = 256                               'Download Data for FlashROM Unit Size
        gc_DownLoadUnitSize_Old = 224                               'Download Data for FlashROM Unit Size

    End Enum

    Public Structure udtUnitData    '機器資料結構, Global Definition Used
        Public mUnitID As String
        Public mUnitLicenseLimitDate As Date
    End Structure
    '\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\檔案結構定義:End\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\\

End Module
