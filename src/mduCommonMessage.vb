Option Strict Off
Option Explicit On
''' <summary>
''' Operator texts in Traditional Chinese. Each download step uses a set: the _Prepare, _OK and
''' _Error_Message texts go to the message area and gcsz_MsgBox_ to the message box. These match
''' PrepareMessage, SuccessMessage, FailMessage and FailMessageBox in udtNormalStatusMachineParm.
''' </summary>
Module mduCommonMessage
	''定義顯示訊息變數
    Public Enum enuCustomerName
        ''' <summary>
        ''' Members take the default values 0 to 6 in declaration order, so the first member is 0
        ''' and the last is 6. Inserting a member anywhere but the end renumbers every member after
        ''' it, which changes any value stored or compared as an integer.
        ''' </summary>
        enuCustomer_Default
        enuCustomer_CJ
        enuCustomer_ELNERO
        enuCustomer_ELNERO_ENG
        enuCustomer_TorneRia
        enuCustomer_DalriTix
        enuCustomer_WELDELIA
    End Enum
    ''' <summary>
    ''' Window title text. Every member of this module is a Public Const, so each value is fixed at
    ''' compile time and cannot be replaced at run time.
    ''' </summary>
    Public Const gcsz_App_Caption As String = "GPS 資料更新(VBN2)"
	''' <summary>
	''' The '(COM #)' wording fits the port range 1 to 16 named in the auto-scan tooltip and in the
	''' connection error text further down.
	''' </summary>
	Public Const gcsz_Label_AutoScanPort As String = "傳輸埠(COM #)"
    Public Const gcsz_Label_FilePathName As String = "資料檔名"
	''' <summary>
	''' The error texts quote button captions in angle brackets, such as &lt;瀏覽&gt;, &lt;開始傳送&gt;
	''' and &lt;自動掃描&gt;. These must stay identical to the caption constants here, or the
	''' instructions name buttons the operator cannot find.
	''' </summary>
	Public Const gcsz_Button_AutoScan As String = "自動掃描"
	Public Const gcsz_Button_PortTest As String = "連結測試"
	''' <summary>
	''' The four spaces inside the exit caption are part of the constant, so any comparison against
	''' this caption must use it as written, not a trimmed or unspaced form.
	''' </summary>
	Public Const gcsz_Button_Exit As String = "離    開"
    Public Const gcsz_Button_Browser As String = "瀏覽"
    Public Const gcsz_Button_DownLoad As String = "開始傳送"
    ''ToolTipTxt字樣
    Public Const gcsz_ToolTipTxt_Button_AutoScan As String = "自動掃描傳輸埠(1 ~ 16)"
    ''' <summary>
    ''' Tooltip texts are single strings with no vbCrLf, unlike the long error texts further down,
    ''' which are joined line by line.
    ''' </summary>
    Public Const gcsz_ToolTipTxt_Button_PortTest As String = "與 GPS 連線測試"
    Public Const gcsz_ToolTipTxt_Button_Exit As String = "離開本程式"
    Public Const gcsz_ToolTipTxt_Button_Browser As String = "GPS 更新檔案選定"
    Public Const gcsz_ToolTipTxt_Button_DownLoad As String = "開始傳送資至 GPS"
    Public Const gcsz_ToolTipTxt_Combo_ComboComPort As String = "傳輸埠選定"
    Public Const gcsz_ToolTipTxt_Text_FileName As String = "GPS 更新檔案名稱"
    Public Const gcsz_ToolTipTxt_Text_DownloadInfo As String = "GPS 及資料檔相關資訊顯示區"
    Public Const gcsz_ToolTipTxt_Label_Message As String = "操作指示或結果之資訊顯示區"
    Public Const gcsz_ToolTipTxt_Progress As String = "傳送進度表"

    ''Error_01 Message
    Public Const gcsz_Message_Error_OperProgram_Abnormal As String = "程式運作異常"
    ''' <summary>
    ''' The texts in this group are short and carry no lettered advice, unlike the step error texts
    ''' further down that tell the operator what to do.
    ''' </summary>
    Public Const gcsz_Message_Error_OperProgram_SendFaile As String = "異常狀況(傳送失敗)"
    ''' <summary>
    ''' The &lt;01&gt; and &lt;02&gt; suffixes are the only on-screen difference between these two
    ''' failures.
    ''' </summary>
    Public Const gcsz_Message_Error_OperProgram_NullAutoTime As String = "程式運作異常<01>"
    Public Const gcsz_Message_Error_OperProgram_PrepareFlashOrEEPToDevice As String = "程式運作異常<02>"

    ''' <summary>
    ''' Worded as a yes/no question about leaving while an update runs, so it suits a box that
    ''' offers both answers; the trailing '?' is part of the text.
    ''' </summary>
    Public Const gcsz_WouldYouEndProgram As String = "GPS的資料更新作業中,您確定要離開本程式嗎?"
    ''' <summary>
    ''' Joining strings with &amp; and vbCrLf still yields a compile-time constant. The leading
    ''' spaces indent the first line in the box.
    ''' </summary>
    Public Const gcsz_UserExitMessage As String = "    資料傳送中被取消!! " & vbCrLf & vbCrLf & " GPS序號表設定記錄可能不正確"

    ''' <summary>
    ''' Spacing at both ends, ' : ' before and ' = ' after, makes it a joint between two pieces;
    ''' appending a status text from below gives, for example, ' : GPS記錄資訊 = 正常'.
    ''' </summary>
    Public Const gcsz_UnitStatus_LeadMessage As String = " : GPS記錄資訊 = "
    ''' <summary>
    ''' None of the six gcsz_UnitStatus_ texts has a separator or padding of its own, so each can
    ''' follow gcsz_UnitStatus_LeadMessage directly.
    ''' </summary>
    Public Const gcsz_UnitStatus_UnKnow As String = "不明"
    Public Const gcsz_UnitStatus_Normal As String = "正常"
    Public Const gcsz_UnitStatus_Error_UID As String = "序號異常"
    Public Const gcsz_UnitStatus_Error_Flash As String = "資料異常(照相資料記憶區)"
    Public Const gcsz_UnitStatus_Error_SYSUnit As String = "裝置異常(Device)"
    ''' <summary>
    ''' Uses the same 資料下載授權期限 wording as gcsz_ListBox_Line_6, so the status and the list label name
    ''' the same period.
    ''' </summary>
    Public Const gcsz_UnitStatus_Error_LicenseOver As String = "資料下載授權期限到期"

    ''' <summary>
    ''' Shown in place of the unit ID when it is not known.
    ''' </summary>
    Public Const gcsz_UnitID_UnKnow As String = "????????"
    ''' <summary>
    ''' The percent lead opens with ' , ', so it reads only as a continuation of text placed before
    ''' it.
    ''' </summary>
    Public Const gcsz_DownLoadPercentLead As String = " , 進度: "
    ''' <summary>
    ''' The timer lead opens a parenthesis that no constant here closes, so whatever appends the
    ''' time value has to supply the closing ')'.
    ''' </summary>
    Public Const gcsz_DownLoadTimeLead As String = ": (計時: "

    ''' <summary>
    ''' The only text in this module written wholly in English.
    ''' </summary>
    Public Const gcsz_UnitIDSetupError As String = "UnitID Init Setup error"

    ''' <summary>
    ''' Spaces inside list labels 1 to 5 pad them so their colons line up in a column; rewording one
    ''' label means re-padding it to match the rest.
    ''' </summary>
    Public Const gcsz_ListBox_Line_1 As String = "檔 案 資 料 版 本  :"
    Public Const gcsz_ListBox_Line_2 As String = "GPS   資 料 版 本  :"
    Public Const gcsz_ListBox_Line_3 As String = "GPS   序          號 :"
    Public Const gcsz_ListBox_Line_4 As String = "GPS   程 式 版 本  :"
    Public Const gcsz_ListBox_Line_5 As String = "GPS   紀 錄 報 告  :"
    Public Const gcsz_ListBox_Line_6 As String = "資料下載授權期限:"

    ''LoadData Message
    Public Const gcsz_Message_LoadData_Prepare As String = "資料準備中,大約需要10秒, 請稍候."
    Public Const gcsz_Message_LoadData_OK As String = "資料準備完成."
    ''' <summary>
    ''' Shows the layout most long error texts use. Four pieces joined by three vbCrLf give a
    ''' headline, an instruction line and the lettered lines a and b. Each line is indented by its
    ''' own leading spaces.
    ''' </summary>
    Public Const gcsz_Message_LoadData_Error_FileNotFound As String = "   異常狀況 : 無法開啟檔案!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a.請輸入正確檔案路徑及檔名" & vbCrLf & "    b.使用<瀏覽>按鍵協助您選取正確檔案"
    ''' <summary>
    ''' This text and the abnormal-file text below share the same four-item advice and differ only
    ''' in the headline after 異常狀況 :, so changes to the advice belong in both.
    ''' </summary>
    Public Const gcsz_Message_LoadData_Error_IncorrectToolVersion As String = "   異常狀況 : 本連線程式版本與資料檔不符!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 請輸入正確版本檔案." & vbCrLf & "    b. 使用<瀏覽>按鍵協助您選取正確版本檔案." & vbCrLf & "    c. 向經銷商索取正確之資料檔." & vbCrLf & "    d. 上本公司網站下載正確之資料檔."
    Public Const gcsz_Message_LoadData_Error_AbnormalFileData As String = "   異常狀況 : 資料檔內容異常!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 請輸入正確版本檔案." & vbCrLf & "    b. 使用<瀏覽>按鍵協助您選取正確版本檔案." & vbCrLf & "    c. 向經銷商索取正確之資料檔." & vbCrLf & "    d. 上本公司網站下載正確之資料檔."
    ''' <summary>
    ''' Box texts take the form 異常狀況(…), with the failed activity in brackets and no advice list.
    ''' </summary>
    Public Const gcsz_MsgBox_LoadData_Error_Message As String = "異常狀況(資料準備失敗)"
    ''LinkToDevice Message
    Public Const gcsz_Message_LinkToDevice_Prepare As String = "切換GPS連結模式."
    ''' <summary>
    ''' Most OK texts are the prepare text with 完成 inserted before the full stop; for example,
    ''' 'GPS連結設定(01).' becomes 'GPS連結設定(01)完成.'.
    ''' </summary>
    Public Const gcsz_Message_LinkToDevice_OK As String = "切換GPS連結模式完成."
    ''' <summary>
    ''' The three-item advice a to c (unplug for 5 seconds, check the cable, press &lt;開始傳送&gt;) is
    ''' repeated verbatim in many constants below. Each copy is its own literal, so changing the
    ''' advice means editing every copy.
    ''' </summary>
    Public Const gcsz_Message_LinkToDevice_Error_Message As String = "   異常狀況 : 無法切換GPS連結模式!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_LinkToDevice_Error_Message As String = "異常狀況(切換GPS連結失敗)"
    ''' <summary>
    ''' From here on, steps are told apart by the number in parentheses, starting at (01). The error
    ''' texts for steps 01 to 07 are otherwise word for word the same, so the number is what shows
    ''' on screen which step failed.
    ''' </summary>
    Public Const gcsz_Message_AttachToDevice_Prepare As String = "GPS連結設定(01)."
    Public Const gcsz_Message_AttachToDevice_OK As String = "GPS連結設定(01)完成."
    Public Const gcsz_Message_AttachToDevice_Error_Message As String = "   異常狀況 : 無法完成GPS設定(01)!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    ''' <summary>
    ''' This box text is shared word for word by steps 01 to 07, 09 and 11, so the box alone does
    ''' not say which step failed.
    ''' </summary>
    Public Const gcsz_MsgBox_AttachToDevice_Error_Message As String = "異常狀況(GPS設定失敗)"
    Public Const gcsz_Message_UpLoadLicenseDate_Prepare As String = "GPS連結設定(02)."
    Public Const gcsz_Message_UpLoadLicenseDate_OK As String = "GPS連結設定(02)完成."
    Public Const gcsz_Message_UpLoadLicenseDate_Error_Message As String = "   異常狀況 : 無法完成GPS設定(02)!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_UpLoadLicenseDate_Error_Message As String = "異常狀況(GPS設定失敗)"
    Public Const gcsz_Message_UpLoadUserID_Prepare As String = "GPS連結設定(03)."
    Public Const gcsz_Message_UpLoadUserID_OK As String = "GPS連結設定(03)完成."
    Public Const gcsz_Message_UpLoadUserID_Error_Message As String = "   異常狀況 : 無法完成GPS設定(03)!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_UpLoadUserID_Error_Message As String = "異常狀況(GPS設定失敗)"
    ''' <summary>
    ''' Both advice lines send the operator to the dealer, whichever way the licence check turned
    ''' out.
    ''' </summary>
    Public Const gcsz_Message_UpLoadUserID_Error_IDCheckError As String = "   異常狀況 : 本GPS已超過更新授權期限,所以更新權限已調降,故無法更新本資料!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 如資料下載授權期限到期, 請與經銷商聯絡." & vbCrLf & "    b. 如未超過更新授權期限時, 請與經銷商聯絡."
    ''' <summary>
    ''' The ID check has its own message and box pair, apart from the generic step 03 pair above;
    ''' its box text names the licence period rather than a setup failure.
    ''' </summary>
    Public Const gcsz_MsgBox_UpLoadUserID_Error As String = "異常狀況(GPS超過更新授權期限)"

    Public Const gcsz_Message_UpLoadUnitStats_Prepare As String = "GPS連結設定(04)."
    Public Const gcsz_Message_UpLoadUnitStats_OK As String = "GPS連結設定(04)完成."
    Public Const gcsz_Message_UpLoadUnitStats_Error_Message As String = "   異常狀況 : 無法完成GPS設定(04)!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_UpLoadUnitStats_Error_Message As String = "異常狀況(GPS設定失敗)"
    Public Const gcsz_Message_UpLoadUnitProgVer_Prepare As String = "GPS連結設定(05)."
    Public Const gcsz_Message_UpLoadUnitProgVer_OK As String = "GPS連結設定(05)完成."
    Public Const gcsz_Message_UpLoadUnitProgVer_Error_Message As String = "   異常狀況 : 無法完成GPS設定(05)!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_UpLoadUnitProgVer_Error_Message As String = "異常狀況(GPS設定失敗)"
    ''' <summary>
    ''' Unlike the generic step 05 error, this advice has no unplug or reconnect items; it only asks
    ''' for a data file that matches the unit's program version.
    ''' </summary>
    Public Const gcsz_Message_UpLoadUnitProgVer_Error_VersionError As String = "   異常狀況 : GPS程式版本不適用於本資料檔!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 向經銷商索取正確版本之資料檔." & vbCrLf & "    b. 下載與本GPS程式版本相容之更新資料檔案."
    Public Const gcsz_MsgBox_UpLoadUnitProgVer_Error_VersionError As String = "異常狀況(GPS程式版本不符)"
    Public Const gcsz_Message_SetSecu_1_Prepare As String = "GPS連結設定(06)."
    Public Const gcsz_Message_SetSecu_1_OK As String = "GPS連結設定(06)完成."
    Public Const gcsz_Message_SetSecu_1_Error_Message As String = "   異常狀況 : 無法完成GPS設定(06)!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_SetSecu_1_Error_Message As String = "異常狀況(GPS設定失敗)"
    Public Const gcsz_Message_UpLoadUnitMapVersion_Prepare As String = "GPS連結設定(07)."
    Public Const gcsz_Message_UpLoadUnitMapVersion_OK As String = "GPS連結設定(07)完成."
    Public Const gcsz_Message_UpLoadUnitMapVersion_Error_Message As String = "   異常狀況 : 無法完成GPS設定(07)!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_UpLoadUnitMapVersion_Error_Message As String = "異常狀況(GPS設定失敗)"
    ''' <summary>
    ''' Shown after the operator declines the older-map question; its lettered list is the path for
    ''' retrying with a newer file.
    ''' </summary>
    Public Const gcsz_Message_UpLoadUnitMapVersion_Error_OldMapVersion As String = "   經使用者取消資料更新(不是較新的版本號碼) !!" & vbCrLf & "  若要重新更新, 請依下列說明處置" & vbCrLf & "    a. 下載較新的版本的更新資料檔案." & vbCrLf & "    b. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    c. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    d. 使用<瀏覽>按鍵協助您選取較新的版本檔案." & vbCrLf & "    e. 使用<開始傳送>按鍵重新執行資料更新."
    ''' <summary>
    ''' Worded as a question asking whether to continue with a file that is not newer, so it needs a
    ''' box the operator can decline.
    ''' </summary>
    Public Const gcsz_MsgBox_UpLoadUnitMapVersion_Warnning_OldMapVersion As String = "資料檔案的版本不是較新的版本 !!" & vbCrLf & " 若資料更新後GPS的警示訊息可能比現在不足," & vbCrLf & " 您確定要資料更新嗎 ?"

    ''' <summary>
    ''' From the erase step onward, the error texts warn that the unit may not work until the update
    ''' is rerun, because its data has already been cleared.
    ''' </summary>
    Public Const gcsz_Message_EraseFlash_Prepare As String = "GPS資料清除中,約需8 ~ 40秒左右, 請稍候."
    Public Const gcsz_Message_EraseFlash_OK As String = "GPS資料清除完成."
    Public Const gcsz_Message_EraseFlash_Error_Message As String = "   異常狀況 : GPS資料清除失敗!!" & vbCrLf & "   注意 : 若不重新執行資料更新, GPS可能無法使用, 請依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_EraseFlash_Error_Message As String = "異常狀況(GPS資料清除失敗)"
    ''' <summary>
    ''' Step numbers resume at (09) after the erase texts, which carry no number of their own.
    ''' </summary>
    Public Const gcsz_Message_PrepareFlashDataBlocks_Prepare As String = "GPS連結設定(09)."
    Public Const gcsz_Message_PrepareFlashDataBlocks_OK As String = "GPS連結設定(09)完成."
    Public Const gcsz_Message_PrepareFlashDataBlocks_Error_Message As String = "   異常狀況 : 無法完成GPS設定(09)!!" & vbCrLf & "    注意 : 若不重新執行資料更新, GPS可能無法使用, 請依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_PrepareFlashDataBlocks_Error_Message As String = "異常狀況(GPS設定失敗)"
    ''' <summary>
    ''' For this step the number (10) appears only in the error text; the prepare and OK texts
    ''' describe the transfer in words instead.
    ''' </summary>
    Public Const gcsz_Message_DownloadFlashDataBlocks_Prepare As String = "資料傳送中, 請稍待."
    Public Const gcsz_Message_DownloadFlashDataBlocks_OK As String = "資料傳送完成."
    Public Const gcsz_Message_DownloadFlashDataBlocks_Error_Message As String = "   異常狀況 : 無法完成GPS資料設定(10)!!" & vbCrLf & "    注意 : 若不重新執行資料更新, GPS可能無法使用, 請依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    ''' <summary>
    ''' From step 10 onward, most box texts read 異常狀況(資料設定失敗) instead of 異常狀況(GPS設定失敗); steps 09 and
    ''' 11 keep the latter.
    ''' </summary>
    Public Const gcsz_MsgBox_DownloadFlashDataBlocks_Error_Message As String = "異常狀況(資料設定失敗)"
    Public Const gcsz_Message_PrepareEEPParmBlocks_Prepare As String = "GPS連結設定(11)."
    Public Const gcsz_Message_PrepareEEPParmBlocks_OK As String = "GPS連結設定(11)完成."
    Public Const gcsz_Message_PrepareEEPParmBlocks_Error_Message As String = "   異常狀況 : 無法完成GPS設定(11)!!" & vbCrLf & "    注意 : 若不重新執行資料更新, GPS可能無法使用, 請依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_PrepareEEPParmBlocks_Error_Message As String = "異常狀況(GPS設定失敗)"
    Public Const gcsz_Message_DownLoadEEParmBlocks_Prepare As String = "GPS連結設定(12)."
    Public Const gcsz_Message_DownLoadEEParmBlocks_OK As String = "GPS連結設定(12)完成."
    ''' <summary>
    ''' The error headlines for steps 10 and 12 to 16 say GPS資料設定, while steps 01 to 07, 09 and 11
    ''' say GPS設定.
    ''' </summary>
    Public Const gcsz_Message_DownLoadEEParmBlocks_Error_Message As String = "   異常狀況 : 無法完成GPS資料設定(12)!!" & vbCrLf & "    注意 : 若不重新執行資料更新, GPS可能無法使用, 請依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_DownLoadEEParmBlocks_Error_Message As String = "異常狀況(資料設定失敗)"
    Public Const gcsz_Message_CheckLicenseDates_Prepare As String = "GPS連結設定(13)."
    Public Const gcsz_Message_CheckLicenseDates_OK As String = "GPS連結設定(13)完成."
    Public Const gcsz_Message_CheckLicenseDates_Error_Message As String = "   異常狀況 : 無法完成GPS資料設定(13)!!" & vbCrLf & "    注意 : 若不重新執行資料更新, GPS可能無法使用, 請依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_CheckLicenseDates_Error_Message As String = "異常狀況(資料設定失敗)"
    Public Const gcsz_Message_SetSecu_2_Prepare As String = "GPS連結設定(14)."
    Public Const gcsz_Message_SetSecu_2_OK As String = "GPS連結設定(14)完成."
    Public Const gcsz_Message_SetSecu_2_Error_Message As String = "   異常狀況 : 無法完成GPS資料設定(14)!!" & vbCrLf & "    注意 : 若不重新執行資料更新, GPS可能無法使用, 請依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_SetSecu_2_Error_Message As String = "異常狀況(資料設定失敗)"
    ''' <summary>
    ''' As with step 10, the number (15) appears only in the error text; the prepare and OK texts
    ''' describe the automatic update of the download licence period in words.
    ''' </summary>
    Public Const gcsz_Message_DownLoadLicenseDate_Prepare As String = "自動更新GPS下載授權期限."
    Public Const gcsz_Message_DownLoadLicenseDate_OK As String = "完成自動更新GPS下載授權期限."
    Public Const gcsz_Message_DownLoadLicenseDate_Error_Message As String = "   異常狀況 : 無法完成GPS資料設定(15)!!" & vbCrLf & "    注意 : 若不重新執行資料更新, GPS可能無法使用, 請依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_DownLoadLicenseDate_Error_Message As String = "異常狀況(資料設定失敗)"
    Public Const gcsz_Message_ResetDevice_Prepare As String = "GPS連結設定(16)."
    Public Const gcsz_Message_ResetDevice_OK As String = "GPS連結設定(16)完成."
    ''' <summary>
    ''' This reset text drops the unusable-unit warning carried by the steps before it.
    ''' </summary>
    Public Const gcsz_Message_ResetDevice_Error_Message As String = "   異常狀況 : 無法完成GPS資料設定(16)!!" & vbCrLf & "    請依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_ResetDevice_Error_Message As String = "異常狀況(資料設定失敗)"
    ''' <summary>
    ''' In the WaitDeviceOK texts, the advice ends with &lt;自動掃描&gt; instead of &lt;開始傳送&gt;. The
    ''' operator reconnects first and then reads the record report to decide whether to rerun the
    ''' update.
    ''' </summary>
    Public Const gcsz_Message_WaitDeviceOK_Prepare As String = "GPS資料檢查中, 大約需要 10 - 15 秒, 請稍待."
    ''' <summary>
    ''' The quoted &lt;GPS紀錄報告: 正常&gt; and 資料異常(照相資料記憶區) reflect gcsz_ListBox_Line_5 and the
    ''' gcsz_UnitStatus_ texts. Change them together so the operator finds the wording on screen.
    ''' </summary>
    Public Const gcsz_Message_WaitDeviceOK_Error_Message As String = "   異常狀況 : GPS沒有回應!!" & vbCrLf & "    請依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<自動掃描>按鍵重新連結GPS." & vbCrLf & "    d. 重新連結成功時, 若顯示 <GPS紀錄報告: 正常>時, 則可正常使用." & vbCrLf & "    e. 重新連結成功時, 若顯示 <GPS紀錄報告: 資料異常(照相資料記憶區)>時, 則須重新執行資料更新."
    Public Const gcsz_MsgBox_WaitDeviceOK_Error_Message As String = "異常狀況(GPS沒有回應)"
    ''' <summary>
    ''' Shares the a to e advice of the no-response text above and differs only in its headline, so
    ''' changes to the advice belong in both.
    ''' </summary>
    Public Const gcsz_Message_WaitDeviceOK_Error_Flash As String = "   異常狀況 : GPS照相記憶區異常!!" & vbCrLf & "    請依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<自動掃描>按鍵重新連結GPS." & vbCrLf & "    d. 重新連結成功時, 若顯示 <GPS紀錄報告: 正常>時, 則可正常使用." & vbCrLf & "    e. 重新連結成功時, 若顯示 <GPS紀錄報告: 資料異常(照相資料記憶區)>時, 則須重新執行資料更新."
    Public Const gcsz_MsgBox_WaitDeviceOK_Error_Flash As String = "異常狀況(GPS照相記憶區異常)"

    Public Const gcsz_Message_DownLoadFinish_Message As String = "資料傳送完成, 可將GPS置於車上使用, 祝您行車平安."
    ''' <summary>
    ''' One of three box texts here that report success rather than failure; the others are
    ''' gcsz_MsgBox_HelloToDevice_OK_Message and gcsz_MsgBox_AutoScan_OK_Message.
    ''' </summary>
    Public Const gcsz_MsgBox_DownLoadFinish_Message As String = "資料更新完成"
    ''' <summary>
    ''' Has no gcsz_Message_HelloToDevice_OK counterpart; the success text exists only as
    ''' gcsz_MsgBox_HelloToDevice_OK_Message. The auto-scan group below follows the same pattern.
    ''' </summary>
    Public Const gcsz_Message_HelloToDevice_Prepare As String = "GPS連線中."
    ''' <summary>
    ''' Unlike the auto-scan text, this one adds a check that the selected COM port is correct.
    ''' </summary>
    Public Const gcsz_Message_HelloToDevice_Error_Message As String = "   異常狀況 : GPS沒有回應!!" & vbCrLf & "    請依下列說明處置" & vbCrLf & "    a. 檢查連結線是否確實插入妥當, 並等待至GPS指示燈連續閃動." & vbCrLf & "    b. 傳輸埠 COM(1~16) 的選擇是否正確." & vbCrLf & "    c. GPS可能剛開機, 但尚未備妥(GPS指示燈恆亮10秒), 請稍後再重試." & vbCrLf & "    d. 若先前因資料更新失敗, 請拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    e. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動."
    Public Const gcsz_MsgBox_HelloToDevice_OK_Message As String = "GPS連線成功"
    Public Const gcsz_MsgBox_HelloToDevice_Error_Message As String = "異常狀況(GPS沒有回應)"
    Public Const gcsz_Message_AutoScan_Prepare As String = "自動掃描中請稍候 !!"
    ''' <summary>
    ''' Its advice ends by sending the operator back to &lt;自動掃描&gt; rather than &lt;開始傳送&gt;, and
    ''' it drops the COM port check found in the connection-test text.
    ''' </summary>
    Public Const gcsz_Message_AutoScan_Error_Message As String = "   異常狀況 : GPS沒有回應!!" & vbCrLf & "    請依下列說明處置" & vbCrLf & "    a. 檢查連結線是否確實插入妥當, 並等待至GPS指示燈連續閃動." & vbCrLf & "    b. GPS可能剛開機, 但尚未備妥(GPS指示燈恆亮10秒), 請稍後再重試." & vbCrLf & "    c. 若先前因資料更新失敗, 請拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    d. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    e. 使用<自動掃描>按鍵重新連結GPS."
    Public Const gcsz_MsgBox_AutoScan_OK_Message As String = "與GPS連線成功"
    Public Const gcsz_MsgBox_AutoScan_Error_Message As String = "異常狀況(GPS沒有回應)"
    ''' <summary>
    ''' Character for character the same as the auto-scan error text, yet a separate constant, so
    ''' the two drift apart if only one is edited; their box texts already differ.
    ''' </summary>
    Public Const gcsz_Message_NormalTimeout_Error_Message As String = "   異常狀況 : GPS沒有回應!!" & vbCrLf & "    請依下列說明處置" & vbCrLf & "    a. 檢查連結線是否確實插入妥當, 並等待至GPS指示燈連續閃動." & vbCrLf & "    b. GPS可能剛開機, 但尚未備妥(GPS指示燈恆亮10秒), 請稍後再重試." & vbCrLf & "    c. 若先前因資料更新失敗, 請拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    d. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    e. 使用<自動掃描>按鍵重新連結GPS."
    Public Const gcsz_MsgBox_NormalTimeout_Error_Message As String = "異常執行狀況 : GPS沒有回應!!"
    ''' <summary>
    ''' The headline names no step, only (運作異常); the advice matches the per-step a to c list and
    ''' ends with &lt;開始傳送&gt;.
    ''' </summary>
    Public Const gcsz_Message_ExceptToReady_Error_Message As String = "   異常狀況 : (運作異常)!!" & vbCrLf & "   依下列說明處置" & vbCrLf & "    a. 拔除連結線並等待5秒後,再重新插上連結線." & vbCrLf & "    b. 檢查連結線確實插入妥當, 並等待至GPS方向指示燈旋轉閃動." & vbCrLf & "    c. 使用<開始傳送>按鍵重新執行資料更新."
    Public Const gcsz_MsgBox_ExceptToReady_Error_Message As String = "異常狀況 : (運作異常)"
End Module
