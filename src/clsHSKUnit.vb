''' <summary>
''' Keeps an 8-byte code and judges it with SumCRC8. The HSKByteArray setter copies the first 8
''' bytes of the given array, which must hold at least 8, then records DataOK. DataOK holds when
''' SumCRC8 over all 8 bytes returns 0; SumCode and SavedSize use a count of 7, leaving out the last
''' byte.
''' </summary>
Friend Class clsHSKUnit

    Enum enHSKDataDefine As Integer

        gc_HSKSize = 8
        gc_SaveHSKSize = 8
        gc_HSKCodeHead = &H2D

    End Enum

    Private mUnitLoadedFlag As Boolean
    Private m_HSK_CodeArray(enHSKDataDefine.gc_SaveHSKSize - 1) As Byte


    Public Sub New()
        mUnitLoadedFlag = False
    End Sub

    Public ReadOnly Property SumCode() As Byte
        Get
            SumCode = SumCRC8(m_HSK_CodeArray, enHSKDataDefine.gc_HSKSize - 1)
        End Get
    End Property
    Public ReadOnly Property SavedSize() As Integer
        Get
            SavedSize = enHSKDataDefine.gc_HSKSize - 1
        End Get
    End Property

    Property HSKByteArray() As Byte()
        Get
            HSKByteArray = m_HSK_CodeArray
        End Get
        Set(ByVal Value As Byte())
            Array.Copy(Value, 0, m_HSK_CodeArray, 0, m_HSK_CodeArray.GetUpperBound(0) - LBound(m_HSK_CodeArray) + 1)
            mUnitLoadedFlag = DataOK
        End Set
    End Property
    ReadOnly Property DataOK() As Boolean
        Get
            If SumCRC8(m_HSK_CodeArray, enHSKDataDefine.gc_HSKSize) = 0 Then
                DataOK = True
            Else
                DataOK = False
            End If
        End Get
    End Property

End Class
