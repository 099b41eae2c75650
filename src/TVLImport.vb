' Connects an import of TVL XML files to the host's import/export interface. ImportData reads the
' chosen file into one string and passes it as the second entry of a call to the stored procedure
' WRPersonDisability_TVLImport over the connection the host passes in. It then reads the third
' entry back as the result text. An empty result with no raised error counts as success, and
' anything else counts as failure. The outcome goes to the callback when one is set, and otherwise
' into the Error entry of Properties.
Option Compare Text
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.VB6Helper

Public Class TVLImport
    Implements ISAFImportExportNET

    Private mCallback As ISAFCallback
    ''' <summary>
    ''' Created in the constructor, so ImportData has a params object to write its Error entry into
    ''' when the host sets no callback.
    ''' </summary>
    Private mProperties As ISAFParams

    Private mSAFConnect As ISAFConnect

    Private WriteOnly Property ISAFImportExportNET_Callback As ISAFCallback Implements ISAFImportExportNET.Callback
        Set
            mCallback = Value
        End Set
    End Property

    Private ReadOnly Property ISAFImportExportNET_ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            ' The two empty arguments fill both %s marks, so "TVL (*%s.xml)|*%s.xml" becomes "TVL
            ' (*.xml)|*.xml".
            Return SStr(safStrings.strTVLFileMask, "", "")
        End Get
    End Property

    Private Property ISAFImportExportNET_Properties As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            Return mProperties
        End Get
        Set(Value As ISAFParams)
            mProperties = Value
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        mProperties = CreateParams()
    End Sub
    Public Sub New()
        Class_Initialize_Renamed()
    End Sub
    Private Sub Class_Terminate_Renamed()
        mProperties = Nothing

    End Sub

    ''' <summary>
    ''' Accepts any options without storing them.
    ''' </summary>
    Private Function ISAFImportExportNET_SetOptions(SAFObject As ISAFObject, Selection As Object) As Boolean _
        Implements ISAFImportExportNET.SetOptions
        Return True
    End Function
    ''' <summary>
    ''' Returns Nothing on every path; results are reported only through the callback or the Error
    ''' property.
    ''' </summary>
    Private Function ISAFImportExportNET_ImportData(SAFConnect As ISAFConnect, FileName As String) As Object Implements ISAFImportExportNET.ImportData
        ISAFImportExportNET_ImportData = Nothing
        On Error GoTo Err_

        mSAFConnect = SAFConnect
        ' With no connection it leaves before the reporting block, so neither the callback nor
        ' Properties hears anything.
        If mSAFConnect Is Nothing Then
            Exit Function
        End If
        ' Option Compare Text makes this check case-insensitive, so ".XML" passes too. Any other
        ' name jumps to Err_ with the open-file message.
        If Right(FileName, 4) <> ".xml" Then
            Err.Raise(vbObjectError, , SStr(safStrings.str_ErrOpenFile))
        End If
        Dim sfile As System.IO.StreamReader
        Dim sdata As String = ""
        ' A byte order mark in the file overrides the system default encoding.
        sfile = New System.IO.StreamReader(FileName, System.Text.Encoding.Default, True)
        sdata = sfile.ReadToEnd()
        sfile.Close()

        Dim retVal As String = ""
        Dim spParams As ISAFParams, safErr As String
        spParams = mSAFConnect.Parent.newISAFParams
        ParamsValue(spParams, "Name") = "WRPersonDisability_TVLImport"
        AddSPParams(spParams, 1, 203, 1, "", 0)
        AddSPParams(spParams, 2, 203, 1, sdata, 0)
        AddSPParams(spParams, 3, 203, 2, Nothing, 0)
        mSAFConnect.Execute("ExecuteSP", spParams)
        ' The third entry is read back after Execute; an empty value means the procedure reported
        ' nothing.
        retVal = ParamsValue(spParams, "SPParams", 3, "Value")
        spParams = Nothing
' Normal flow also falls through to this label, so the reporting below runs both after success and
' after any raised error.
Err_:
        If Err.Number Then
            GoTo Show_Err
            Resume
Show_Err:
        End If
        safErr = Err.Description
        On Error Resume Next
        ' Success needs both an empty procedure result and no error description.
        If retVal = "" AndAlso safErr = "" Then
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.ModText, "", Nothing)
                mCallback.MsgBox(124, SStr(safStrings.msg_ExSuccess), SAFMsgBoxStyle.vbOKOnly, "", "", 0)
            Else
                ParamsValue(mProperties, "Error") = "OK"
            End If
        Else
            If Not mCallback Is Nothing Then
                mCallback.Notify(124, enuSAFNotifies.ModText, " ", Nothing)
                mCallback.MsgBox(124, retVal & vbCrLf & safErr, SAFMsgBoxStyle.vbExclamation, "", "", 0)
            Else
                ParamsValue(mProperties, "Error") = retVal & vbCrLf & safErr
            End If
        End If

        ' Clears the error so it does not reach the host after the function returns.
        Err.Clear()
    End Function
    Public Shadows Function ExportData(SAFObject As ISAFObject, Selection As Object, FileName As String) As Object Implements ISAFImportExportNET.ExportData
        ExportData = Nothing
    End Function

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin
    Public Property Mode As String Implements ISAFImportExportNET.Mode
End Class
