Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Namespace DNC
Module DNCMod
    Public bFound As Boolean
    Public sAccNo, sGlobPhone1, sGlobPhone2, sGlobPhone3, sCommonDir, sUserID, sSysDir As String
    Public sGoldDir, sClipLic As String
    Public bLogged As Boolean

    Structure C2
        Dim Field As String
        Dim Value As String
    End Structure

    Structure typAddFields
        Dim Table As String
        Dim Field As String
        Dim Mando As Boolean
    End Structure

    Structure sTrackType
        Dim sName As String
        Dim sTrackNo As String
    End Structure
    '-------------------------------
    'Global Variables
    '-------------------------------
    Public sGlobGM As String
    '----------------------------------------------
    ' GoldMine EAI Global API structures/enumeration
    '----------------------------------------------
    ''NV enumeration and structures
    Enum GMWNVValueType
        GMW_NV_VALUE_TYPE_NO_NAME = 0
        GMW_NV_VALUE_TYPE_SINGLE_STRING = 1
        GMW_NV_VALUE_TYPE_MULTI_STRING = 2
        GMW_NV_Value_Type_Single_NV = 3
        GMW_NV_VALUE_TYPE_MULTI_NV = 4
    End Enum

    Enum GMWNVNotification
        GMW_NV_NOTIFY_NOTHING = 0
        GMW_NV_NOTIFY_DELETE = 1
        ' NOTE: you can receive notifications about any
        ' changes to any value. The notification codes will
        ' be defined here in the release version.
        ' So far I'm keeping notifications to this single
        ' notification code: GMW_NV_NOTIFY_DELETE.
        ' This causes the notification proc to be called when the value
        ' is going to be deleted, either by you, by the next call in the
        ' DNC, or if the value is overwritten by another value (for a
        ' single value, for example).
        ' Currently, call to this type of notification does NOT
        ' cause the value to actually be deleted. The value remains
        ' in the NV structure until you delete unconditionally either
        ' by calling GMW_NV_SetEmptyValue(), GMW_SetValue() with
        ' an empty or nonexisted value, GMW_ClearName(), GMW_ClearAll(),
        ' or when NV is getting deleted itself by calling GMW_NV_Delete().
        ' The return value of 1 from you right now causes all Get functions
        ' to not return current value of the notifying value.
        ' This gives you a change to return the deleted value
        ' without actually deleting it from NV.
    End Enum
    '
    'The following UDT is used to pass strings in and out of DLL functions.
    'It will most likely be hidden from the GMW funcitons in the GoldMine.bas file.
    'But it will be used for some NV functions with string return value that are
    'declared explicitly in GMADO.bas file.
    '
    Structure GMWStr
        Dim Ptr As IntPtr
    End Structure

    Structure GMLicInfo
        <VBFixedString(60), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=60)> Public Licensee As String
        <VBFixedString(20), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=20)> Public LicNo As String
        <VBFixedString(20), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=20)> Public SiteName As String
        Public LicUsers As Integer
        Public SQLUsers As Integer
        Public GSSites As Integer
        Public IsDemo As Integer
        Public IsServerLic As Integer
        Public IsRemoteLic As Integer
        Public ISUSALic As Integer
        Public iReserved1 As Integer
        Public iReserved2 As Integer
        Public iReserved3 As Integer
        <VBFixedString(100), System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValTStr, SizeConst:=100)> Public sReserved As String
    End Structure

    '------------------------------------------------------------------------------------------------------------------------
    'Declares for external DLLs
    '------------------------------------------------------------------------------------------------------------------------
    Public Declare Function GMW_LoadBDE Lib "gm6s32.dll" (ByVal strSysDir As String, ByVal strGoldDir As String, ByVal strCommonDir As String, ByVal strUser As String, ByVal strPassword As String) As Integer
    Public Declare Function GMW_UnloadBDE Lib "gm6s32.dll" () As Integer
    Public Declare Function GMW_Login Lib "gm6s32.dll" (ByRef strUser As String, ByRef strPassword As String, ByRef strSQLUser As String, ByRef strSQLPassword As String) As Integer
    Public Declare Function GMW_Logout Lib "gm6s32.dll" () As Integer
    '
    '
    'Multi-User login
    '
    '
    'Multi-users. Use those entry points when logging on to a Multi-User Gold
    'in order to support SQL version since only there you need to have multiple sessions.
    'When logging into FoxPro (Access) Gold there is only one session at a time, so you do not
    'login to multiple sessions.
    '
    '
    Public Declare Function GMW_MULogin Lib "gm6s32.dll" (ByRef strUser As String, ByRef strPassword As String, ByRef strSQLUser As String, ByRef strSQLPassword As String, ByRef strCommonDir As String) As Integer
    Public Declare Function GMW_MULogout Lib "gm6s32.dll" (ByVal nSessionID As Integer) As Integer
    Public Declare Function GMW_MUBeginSession Lib "gm6s32.dll" (ByVal nSessionID As Integer) As Integer
    Public Declare Function GMW_SetSQLUserPass Lib "gm6s32.dll" (ByVal strUserName As String, ByVal strPassword As String) As Integer
    Public Declare Function GMW_GetLicenseInfo Lib "gm6s32.dll" (ByRef LicInfo As GMLicInfo) As Integer
    '
    Public Declare Function GMW_DS_Query Lib "gm6s32.dll" (ByRef strSQL As String, ByRef strFilter As String, ByRef strFDlm As String, ByRef strRDlm As String) As Integer
    Public Declare Function GMW_DS_Range Lib "gm6s32.dll" (ByRef strTable As String, ByRef strTag As String, ByRef strTopLimit As String, ByRef strBotLimit As String, ByRef strFields As String, ByRef strFilter As String, ByRef strFDlm As String, ByRef strRDlm As String) As Integer
    Public Declare Function GMW_DS_Fetch Lib "gm6s32.dll" (ByVal iHandle As Integer, ByRef strbuf As String, ByVal iBufSize As Integer, ByVal nGetRecs As Integer) As Integer
    Public Declare Function GMW_DS_Close Lib "gm6s32.dll" (ByVal iHandle As Integer) As Integer
    Public Declare Function GMW_SQLStream Lib "gm6s32.dll" (ByRef szSQL As String, ByRef szFilter As String, ByVal nStartRec As Integer, ByVal nGetRecs As Integer, ByRef szBuf As String, ByVal iBufSize As Integer, ByRef szFDlm As String, ByRef szRDlm As String) As Integer
    Public Declare Function GMW_DB_Open Lib "gm6s32.dll" (ByVal strTableName As String) As Integer
    Public Declare Function GMW_DB_Close Lib "gm6s32.dll" (ByVal lArea As Integer) As Integer
    Public Declare Function GMW_DB_Append Lib "gm6s32.dll" (ByVal lArea As Integer, ByVal strRecID As String) As Integer
    Public Declare Function GMW_DB_Replace Lib "gm6s32.dll" (ByVal lArea As Integer, ByVal strField As String, ByVal strData As String, ByVal iAddTo As Integer) As Integer
    Public Declare Function GMW_DB_Delete Lib "gm6s32.dll" (ByVal lArea As Integer) As Integer
    Public Declare Function GMW_DB_Unlock Lib "gm6s32.dll" (ByVal lArea As Integer) As Integer
    Public Declare Function GMW_DB_Read Lib "gm6s32.dll" (ByVal lArea As Integer, ByRef strField As String, ByRef strbuf As String, ByVal lBufSize As Integer) As Integer
    Public Declare Function GMW_DB_Top Lib "gm6s32.dll" (ByVal lArea As Integer) As Integer
    Public Declare Function GMW_DB_Bottom Lib "gm6s32.dll" (ByVal lArea As Integer) As Integer
    Public Declare Function GMW_DB_SetOrder Lib "gm6s32.dll" (ByVal lArea As Integer, ByRef strTag As String) As Integer
    Public Declare Function GMW_DB_Seek Lib "gm6s32.dll" (ByVal lArea As Integer, ByRef strParam As String) As Integer
    Public Declare Function GMW_DB_Skip Lib "gm6s32.dll" (ByVal lArea As Integer, ByVal lSkip As Integer) As Integer
    Public Declare Function GMW_DB_Goto Lib "gm6s32.dll" (ByVal lArea As Integer, ByVal strRecNo As String) As Integer
    Public Declare Function GMW_DB_Move Lib "gm6s32.dll" (ByVal lArea As Integer, ByRef strCommand As String, ByRef strParam As String) As Integer
    Public Declare Function GMW_DB_Search Lib "gm6s32.dll" (ByVal lArea As Integer, ByRef strExpr As String, ByRef strRecID As String) As Integer
    Public Declare Function GMW_DB_Filter Lib "gm6s32.dll" (ByVal lArea As Integer, ByRef strFilterExpr As String) As Integer
    Public Declare Function GMW_DB_Range Lib "gm6s32.dll" (ByVal lArea As Integer, ByRef strMin As String, ByRef strMax As String, ByRef strTag As String) As Integer
    Public Declare Function GMW_DB_RecNo Lib "gm6s32.dll" (ByVal lArea As Integer, ByRef strRecID As String) As Integer
    Public Declare Function GMW_DB_IsSQL Lib "gm6s32.dll" (ByVal lArea As Integer) As Integer
    Public Declare Function GMW_DB_QuickSeek Lib "gm6s32.dll" (ByRef strTableName As String, ByRef strIndex As String, ByRef strSeekValue As String, ByRef strRecID As String) As Integer
    Public Declare Function GMW_DB_QuickRead Lib "gm6s32.dll" (ByRef strTableName As String, ByRef strRecID As String, ByRef strField As String, ByRef strValue As String, ByVal iLen As Integer) As Integer
    Public Declare Function GMW_DB_QuickReplace Lib "gm6s32.dll" (ByRef strTableName As String, ByRef strRecID As String, ByRef strField As String, ByRef strValue As String, ByVal iAddTo As Integer) As Integer
    Public Declare Function GMW_SyncStamp Lib "gm6s32.dll" (ByRef strStamp As String, ByRef strOutBuf As String) As Integer
    Public Declare Function GMW_UpdateSyncLog Lib "gm6s32.dll" (ByRef strTable As String, ByRef strRecID As String, ByRef strField As String, ByRef strAction As String) As Integer
    Public Declare Function GMW_ReadImpTLog Lib "gm6s32.dll" (ByRef strFile As String, ByVal lDelWhenDone As Integer, ByRef strStatus As String) As Integer
    Public Declare Function GMW_NewRecID Lib "gm6s32.dll" (ByRef strRecID As String, ByRef strUser As String) As GMWStr
    Public Declare Function GMW_HistAccess Lib "gm6s32.dll" (ByRef szRecType As String, ByRef szUserID As String) As Integer
    Public Declare Sub CopyMemory Lib "kernel32" Alias "RtlMoveMemory" (ByVal Dest As String, ByVal Src As IntPtr, ByVal Length As Integer)
    Public Declare Function lstrlen Lib "kernel32" Alias "lstrlenA" (ByVal gmstrptr As IntPtr) As Integer
    '
    'GoldMine EAI
    '
    Public Declare Function GMW_Execute Lib "gm6s32.dll" (ByRef strFuncName As String, ByVal hgmnv As Integer) As Integer
    Public Declare Function GMW_NV_Create Lib "gm6s32.dll" () As Integer
    Public Declare Function GMW_NV_CreateCopy Lib "gm6s32.dll" (ByVal hgmnv As Integer) As Integer
    Public Declare Sub GMW_NV_Delete Lib "gm6s32.dll" (ByVal hgmnv As Integer)
    Public Declare Sub GMW_NV_Copy Lib "gm6s32.dll" (ByVal hgmnvDestination As Integer, ByVal hgmnvSource As Integer)
    Public Declare Function GMW_NV_GetValueType Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String) As GMWNVValueType
    Public Declare Function GMW_NV_GetValue Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String, ByRef strDefaultValue As String) As GMWStr
    Public Declare Sub GMW_NV_SetValue Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String, ByRef strValue As String)
    Public Declare Function GMW_NV_GetNvValue Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String) As Integer
    Public Declare Sub GMW_NV_SetNvValue Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String, ByVal hgmnvValue As Integer)
    Public Declare Function GMW_NV_SetEmptyNvValue Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String) As Integer
    Public Declare Sub GMW_NV_SetStr Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strDlmName As String, ByRef strDlmVal As String, ByRef strData As String)
    Public Declare Function GMW_NV_NameExists Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String) As Integer
    Public Declare Sub GMW_NV_EraseName Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String)
    Public Declare Sub GMW_NV_EraseAll Lib "gm6s32.dll" (ByVal hgmnv As Integer)
    Public Declare Function GMW_NV_Count Lib "gm6s32.dll" (ByVal hgmnv As Integer) As Integer
    Public Declare Function GMW_NV_GetValueTypeFromIndex Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByVal index As Integer) As Integer
    Public Declare Function GMW_NV_GetNameFromIndex Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByVal index As Integer) As GMWStr
    Public Declare Function GMW_NV_GetValueFromIndex Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByVal index As Integer) As GMWStr
    Public Declare Function GMW_NV_GetMultiValueCount Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String) As Integer
    Public Declare Function GMW_NV_GetMultiValue Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String, ByVal n As Integer, ByRef strDefaultValue As String) As GMWStr
    Public Declare Function GMW_NV_GetMultiNvValue Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String, ByVal n As Integer) As Integer
    Public Declare Function GMW_NV_AppendValue Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String, ByRef strValue As String) As Integer
    Public Declare Function GMW_NV_AppendNvValue Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String, ByVal hgmnvValue As Integer) As Integer
    Public Declare Function GMW_NV_AppendEmptyNvValue Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByRef strName As String) As Integer
    Public Declare Function GMW_NV_GetRoot Lib "gm6s32.dll" (ByVal hgmnv As Integer) As Integer
    Public Declare Function GMW_NV_GetParent Lib "gm6s32.dll" (ByVal hgmnv As Integer) As Integer
    Public Declare Function GMW_NV_IsRoot Lib "gm6s32.dll" (ByVal hgmnv As Integer) As Integer
    '
    'These int and bool Set/Get/Multi functions suck in Basic. They exist here just
    'so that you can get the sense of how they should work in any other language.
    '
    Public Declare Sub GMW_NV_SetInt Lib "gm6s32.dll" Alias "GMW_NV_SetIntValue" (ByVal hgmnv As Integer, ByRef strName As String, ByVal Value As Integer)
    Public Declare Sub GMW_NV_AppendInt Lib "gm6s32.dll" Alias "GMW_NV_AppendIntValue" (ByVal hgmnv As Integer, ByRef strName As String, ByVal Value As Integer)
    Public Declare Function GMW_NV_GetInt Lib "gm6s32.dll" Alias "GMW_NV_GetIntValue" (ByVal hgmnv As Integer, ByRef strName As String, ByVal defValue As Integer) As Integer
    Public Declare Function GMW_NV_GetIntMulti Lib "gm6s32.dll" Alias "GMW_NV_GetIntMultiValue" (ByVal hgmnv As Integer, ByRef strName As String, ByVal defValue As Integer) As Integer
    Public Declare Sub GMW_NV_SetBool Lib "gm6s32.dll" Alias "GMW_NV_SetBoolValue" (ByVal hgmnv As Integer, ByRef strName As String, ByVal Value As Integer)
    Public Declare Sub GMW_NV_AppendBool Lib "gm6s32.dll" Alias "GMW_NV_AppendBoolValue" (ByVal hgmnv As Integer, ByRef strName As String, ByVal Value As Integer)
    Public Declare Function GMW_NV_GetBool Lib "gm6s32.dll" Alias "GMW_NV_GetBoolValue" (ByVal hgmnv As Integer, ByRef strName As String, ByVal defValue As Integer) As Integer
    Public Declare Function GMW_NV_GetBoolMulti Lib "gm6s32.dll" Alias "GMW_NV_GetBoolMultiValue" (ByVal hgmnv As Integer, ByRef strName As String, ByVal defValue As Integer) As Integer

    Public Declare Sub GMW_NV_UnObserve Lib "gm6s32.dll" (ByVal hgmnv As Integer, ByVal lObserverKey As Integer)
    '
    'End Of GoldMine EAI
    '
    'This is a helper function just for the Basic sample program. We can pass native strings into
    'GoldMine EAI versions of Set function, no need to GMString Type. Functions that accept input string
    'parameter declared with ByRef strName As String! to work with string type directly.
    'Other languages that will pass string type versions (not GMString type) will use omitted params
    '(VB) in DNCNVGlb.tlb that define these functions declared exactly the same as in
    'gm6s32.pas.
    '
    Public Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long

    '-----------------------------------------------------------------------------------------------------------------------
    'END Declares for external DLLs
    '-----------------------------------------------------------------------------------------------------------------------

    Public Sub GMW_NV_SetBoolValue(ByVal hgmnv As Long, ByVal strName As String, ByVal bValue As Boolean)
        GMW_NV_SetBool(hgmnv, strName, CInt(bValue) * -1)
    End Sub

    Public Function GMW_NV_GetBoolValue(ByVal hgmnv As Long, ByVal strName As String, ByVal bdefValue As Boolean) As Boolean
        Return GMW_NV_GetBool(hgmnv, strName, CInt(bdefValue) * -1) <> 0
    End Function

    Public Function GMW_NV_GetBoolMultiValue(ByVal hgmnv As Long, ByVal strName As String, ByVal bdefValue As Boolean) As Boolean
        Return GMW_NV_GetBoolMulti(hgmnv, strName, CInt(bdefValue) * -1) <> 0
    End Function

    Public Sub GMW_NV_AppendBoolValue(ByVal hgmnv As Long, ByVal strName As String, ByVal bValue As Boolean)
        GMW_NV_AppendBool(hgmnv, strName, CInt(bValue) * -1)
    End Sub


    Public Function NotifyProc(ByVal hgmnv As Long, ByVal notifycode As GMWNVNotification, ByVal dwParam As Long, ByVal lKey As Long) As Integer
    End Function

    Public Function GMString(ByVal strPtr As DNCMod.GMWStr) As String
        Dim lLen As Long
        Dim strTemp() As String
        lLen = lstrlen(strPtr.Ptr)
        If lLen = 0 Then
            Exit Function
        End If
        ReDim strTemp(0 To lLen - 1)
        strTemp(0) = VB.Space(lLen)
        CopyMemory(strTemp(0), strPtr.Ptr, UBound(strTemp) + 1)
        GMString = StrConv(strTemp(0), VbStrConv.None)
    End Function
    '
    Public Function OpenURL(ByVal URL As String) As Long
        System.Diagnostics.Process.Start("IExplore", URL)
    End Function

    Public Function OpenAURL(ByVal URL As String) As Long
        System.Diagnostics.Process.Start(URL)
    End Function
    '
    Public Function dhFilExists(ByVal strFile As String) As Boolean
        On Error GoTo fphfErr
        If Len(RTrim(strFile)) = 0 Then
            dhFilExists = False
        Else
            dhFilExists = Len(Dir(strFile)) > 0
        End If
fphfErr:
        On Error GoTo 0
    End Function
    Public Function GetLicense(ByVal sName As String, ByVal sTransLicNo As String) As Boolean
        Dim LicInfo As GMLicInfo
        Dim iTemp As Integer
        Dim sKey As String
        Dim sStatus As String
        Dim iFactor As Integer     'how many characters to move 'next'.  (1-3)
        Dim lLen As Integer        'length of transformed licence no.
        Dim i As Integer
        Dim iLenTemp As Integer
        Dim iSubLen As Integer     'length of subtransformed software data.
        Dim sSWData As String
        Dim sTemp As String
        Dim sLicNo As String       'software data rebuilt from the transformed key
        Dim sInputLic As String    'full transform key (sLicNo & sSWData)
        Dim iClientLic As Integer
        Dim iGMLic As Integer      'Number of available goldmine licenses.
        Dim iAvailLic As Integer   'iGMLic - iClientLic
        Dim sLicGM As String       'sSWData with iLicNo removed
        Dim sLicClient As String   'iLicNo converted from a string of 'a' values.
        iTemp = GMW_GetLicenseInfo(LicInfo)
        'First load GM specific License Info.
        sSWData = RTrim(LicInfo.Licensee)
        sTemp = RTrim(LicInfo.LicNo)
        iGMLic = LicInfo.LicUsers
        If sName = "Demo" Then
            sClipLic = sSWData & " - " & iGMLic          'Not used on Contact Records yet.
            GetLicense = demo()
            Exit Function
        End If

        sInputLic = sTransLicNo

        sKey = Right$(sInputLic, 1)
        Select Case sKey
            Case "A"
                iFactor = 1
            Case "B"
                iFactor = 2
            Case "C"
                iFactor = 3
            Case Else
                Pirate("Improper license format")
        End Select

        lLen = Len(sInputLic) - 1           'Find actual length of transformed license no.
        sInputLic = Left$(sInputLic, lLen)  'Chop the transform factor (last alphabet) off.

        'Transform into software data.
        If lLen / 2 = Int(lLen / 2) Then
            iTemp = 1                       'iTemp the moving pointer
            iLenTemp = lLen
            While iTemp <= lLen
                sLicNo = sLicNo & Mid$(sInputLic, iTemp, 1)
                iTemp = iTemp + 2
            End While

            While iLenTemp <> 0
                sLicNo = sLicNo & Mid$(sInputLic, iLenTemp, 1)
                iLenTemp = iLenTemp - 2
            End While
        Else
            iTemp = 1
            iLenTemp = lLen - 1
            While iTemp <> lLen             'iTemp = moving pointer
                sLicNo = sLicNo & Mid$(sInputLic, iTemp, 1)
                iTemp = iTemp + 2
            End While
            sLicNo = sLicNo & Mid$(sInputLic, iTemp, 1)
            While iLenTemp <> 0             'iLenTemp doesn't move
                sLicNo = sLicNo & Mid$(sInputLic, iLenTemp, 1)
                iLenTemp = iLenTemp - 2
            End While
        End If
        'reset dehacked watermark string.
        sInputLic = Right$(sLicNo, iFactor) 'Extract transform factor
        For i = 1 To iFactor                'Convert back into number.
            sLicClient = sLicClient & LTrim$(Str$(Asc(Mid$(sInputLic, i, 1)) - 65))
            'Str$() returns a leading space for positive numbers, hence the LTrim$.
        Next i

        sInputLic = ""
        lLen = Len(sLicNo) - iFactor        'The now non-transformed Software data
        sLicNo = Left$(sLicNo, lLen)        'Without iFactor appended to end.
        For i = 1 To lLen                   'i - the moving pointer
            iFactor = Asc(Mid$(sLicNo, i, 1))
            'mirror every letter
            iFactor = 187 - iFactor
            sKey = Chr(iFactor)
            sInputLic = sInputLic & sKey        'Same variable to hold new data.
        Next i
        iSubLen = Len(RTrim$(sInputLic))
        If RTrim$(sInputLic) <> Left$(sSWData, iSubLen) Then
            Pirate(sInputLic & " doesn't match " & Left$(sSWData, iSubLen))
        End If
        If Val(sLicClient) < iGMLic Then
            Pirate("You need " & iGMLic & " licenses and have " & sLicClient)
        End If
        GetLicense = True
    End Function

    Public Sub Pirate(ByVal sMsg As String)
        MsgBox(sMsg, MsgBoxStyle.Critical, "The Program Will End")
        End
    End Sub

    Private Function demo() As Boolean
        Dim sLine As String
        Dim dStartDate As String
        Dim dDate As Date
        Dim pathbuf As String
        Dim sSaved1 As String
        Dim nSize As Integer
        Dim lDays As Long
        Dim Prog As SetUp

        pathbuf = VB.Space(255)
        Prog = New DNC.SetUp
        nSize = GetWindowsDirectory(pathbuf, 255)
        sSaved1 = VB.Left(pathbuf, nSize) & "\IWDNCdemo.dat"
        ''Log Date
        If dhFilExists(sSaved1) Then
            Dim oInStream As System.IO.StreamReader
            oInStream = New System.IO.StreamReader(New System.IO.FileStream(sSaved1, System.IO.FileMode.OpenOrCreate))
            sLine = oInStream.ReadLine
            oInStream.Close()
            dStartDate = sLine
            dDate = DateValue(dStartDate)
            lDays = DateDiff(Microsoft.VisualBasic.DateInterval.Day, dDate, DateValue(DateString))
            If lDays > 14 Then
                MsgBox("   You have exceeded your trial period" & Chr(13) & "Send an email to sales@vendor.example" & Chr(13) & "and 'Paste' from the clipboard to the body" & Chr(13) & "   to obtain a license for the program." & Chr(13) & "     Do NOT reload the program, as it will" & Chr(13) & "delete the database, although the program" & Chr(13) & "              still will not work.   ")
                OpenURL("http://www.vendor.example/dncalert.aspx")
                Return False
            End If
        Else
            Dim oObj As System.IO.StreamWriter
            oObj = New System.IO.StreamWriter(sSaved1, True)
            oObj.WriteLine(DateString)
            oObj.Flush()
            oObj.Close()
        End If
        Return True
    End Function
    '
    Public Sub killprog()
        End
    End Sub
    '
    'Login()
    '
    Public Function Login(ByVal sSQL As String, ByVal sPWD As String, ByVal sLocPath As String) As Boolean
        Dim RetVal As Long
        Dim cDDE As New DDEVB.TCCDDEClass
        Dim hGoldMineDDE As Integer
        Dim msg As String
        Dim Retry As Integer
        Dim sReplyMsg As String = VB.Space(255)
        Dim sTableName As String
        '
        'Get the location of GoldMine.exe.  Should be running so this should work.
        '
        '
        'get GM common dir.
        hGoldMineDDE = cDDE.DDEInit("GoldMine", "Data")
        If hGoldMineDDE = 0 Then
            If cDDE.RegisterMe("YOUR_DDEVB_REGISTRATION_KEY") Then
                hGoldMineDDE = cDDE.DDEInit("GoldMine", "Data")
            Else
                MsgBox("Cannot register DDEVB.dll", MsgBoxStyle.Critical, "Make an Internet connection and restart")
                Login = False
                Exit Function
            End If
        End If
        sUserID = cDDE.DDERequest(hGoldMineDDE, "&UserName")
        sCommonDir = cDDE.DDERequest(hGoldMineDDE, "&CommonDir")
        sGoldDir = cDDE.DDERequest(hGoldMineDDE, "&GoldDir")
        sSysDir = cDDE.DDERequest(hGoldMineDDE, "&SysDir")
        '
        'Close the DDE conversation with GoldMine. We do not need it anymore.
        '
        cDDE.DDEClose(hGoldMineDDE)
        If VB.Right(sLocPath, 1) <> "\" Then sLocPath = sLocPath & "\"
        If dhFilExists(sLocPath & "gm6s32.dll") Then If dhFilExists(sSysDir & "gmw6.exe") Then Kill(sLocPath & "gm6s32.dll")
        Retry = 0
        RetVal = GMW_SetSQLUserPass(sSQL, sPWD)
        If RetVal <> 1 Then '
            msg = "Your SQL log in and password are non-standard"
            MsgBox(msg, MsgBoxStyle.Critical, "Contact the Wizard")
            Login = False
            Exit Function
        End If
        RetVal = GMW_LoadBDE(sSysDir, sGoldDir, sCommonDir, "ELVANO", "")
        If RetVal <> 1 Then
            ' -4 is kept apart from errors other than the ELVANO user not existing; for those the user is created only when asked to.
            If RetVal = -4 OrElse MsgBox("Create the user 'ELVANO' in GoldMine now, with no password and all rights?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, "Cannot log into GoldMine") <> MsgBoxResult.Yes Then
                MsgBox("Manually create a user in GoldMine called 'ELVANO' in GoldMine with no password.", MsgBoxStyle.Critical, "Cannot log into GoldMine")
                Login = False
                Exit Function
            End If
            sTableName = "USERS"
            Dim lArea2 As Long
            lArea2 = GMW_DB_Open(sTableName)
            RetVal = GMW_DB_Append(lArea2, sReplyMsg)
            RetVal = GMW_DB_Goto(lArea2, sReplyMsg)
            Try
                RetVal = GMW_DB_Replace(lArea2, "UserName", "ELVANO", Nothing)
            Catch
                MsgBox("Manually create a user in GoldMine called 'ELVANO' in GoldMine with no password.", MsgBoxStyle.Critical, "Cannot log into GoldMine")
                Login = False
                Exit Function
            End Try
            RetVal = GMW_DB_Replace(lArea2, "USecurity", "!37*P$=]\NV#XO!?Z X%/;L$3# -T##@DR- #5<7D$<^#IV$SJ,@_#X$[[- \%R1Q#[FTU@$&#Q`J#$Z_,%!#@_-)!M>7{;$`;8Z@ O0IWJ$Y]*F#!H7GJ8#", Nothing)
            RetVal = GMW_DB_Replace(lArea2, "Name", "Never change this", Nothing)
            RetVal = GMW_DB_Replace(lArea2, "UserGroup", "ALL", Nothing)
            RetVal = GMW_DB_Close(lArea2)
            RetVal = GMW_LoadBDE(sSysDir, sGoldDir, sCommonDir, "ELVANO", "")
            If RetVal <> "1" Then
                MsgBox("Manually create a user in GoldMine called 'ELVANO' in GoldMine with no password.", MsgBoxStyle.Critical, "Cannot log into GoldMine")
                Login = False
                Exit Function
            End If
        End If
        Login = True
    End Function
    '
    '
    'Logout
    '
    '
    Public Function logout()
        GMW_UnloadBDE()
    End Function
End Module
End Namespace
