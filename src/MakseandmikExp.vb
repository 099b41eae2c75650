' Exports payment-data XML to a file through a stored procedure on the host connection. The
' constructor fills Properties with a default FileMask. ExportData takes the connection from the
' SAF object and turns Selection into a numeric ID. It runs "ExportMakseandmikXML", prefixes the
' returned body with an XML declaration and writes the file. The outcome goes to the callback as a
' message box, or to the "Error" property when no callback was set.
Option Compare Text
Imports Mellaria.SAF.SAFTypeLibNET
Imports Mellaria.SAF.SAFParamsTypeLib
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFPluginNET
Imports Mellaria.SAF.VB6Helper

Public Class MakseandmikExp
    Implements ISAFImportExportNET

    ''' <summary>
    ''' Set by the host through Callback. While it stays Nothing, results go into the "Error"
    ''' property instead of dialogs.
    ''' </summary>
    Private mCallback As SAFTypeLibNET.ISAFCallback
    Private mProperties As SAFParamsTypeLib.ISAFParams
    Private mSAFConnect As SAFTypeLibNET.ISAFConnect

    Public Property IsNETPlugin As Boolean Implements ISAFImportExportNET.IsNETPlugin

    Private WriteOnly Property ISAFImportExportNET_Callback As ISAFCallback Implements ISAFImportExportNET.Callback
        Set(value As ISAFCallback)
            mCallback = value
        End Set
    End Property

    Private Property ISAFImportExportNET_Properties As ISAFParams Implements ISAFImportExportNET.Properties
        Get
            ISAFImportExportNET_Properties = mProperties
        End Get
        Set(value As ISAFParams)
            mProperties = value
        End Set
    End Property

    Private Sub Class_Initialize_Renamed()
        ' klassi ülesseadmine
        mProperties = VB6Helper.VB6Helper.CreateParams
        ' The default file mask is stored at construction, so the host can read it through
        ' Properties before exporting.
        SAFServFunctions.ParamsValue(mProperties, "FileMask") = UIStrings.SStr(UIStrings.safStrings.strMakseandmikMask, "", "")
    End Sub

    Public Sub New()
        Class_Initialize_Renamed()
    End Sub

    Private Sub Class_Terminate_Renamed()
        ' klassi lammutamine
        mProperties = Nothing
    End Sub

    Private Function ISAFImportExportNET_SetOptions(SAFObject As ISAFObject, Selection As Object) As Boolean Implements ISAFImportExportNET.SetOptions
        ' Accepts without prompting, so export goes ahead with Selection as given.
        ISAFImportExportNET_SetOptions = True
    End Function

    Private Function ISAFImportExportNET_ExportData(SAFObject As ISAFObject, Selection As Object, FileName As String) As Object Implements ISAFImportExportNET.ExportData
        Dim ErrDescr As String = ""
        Dim SelectionID As Integer
        ' ühenduse loomine
        ' ühenduse loodud, tagastab SAFEngine ühenduse
        mSAFConnect = SAFObject.SAFConnect
        ' Selection gives an ID only when it is numeric. For example, "42" gives 42 and "12.7"
        ' gives 13 through CInt rounding. Nothing or "abc" leave 0, and the function returns with
        ' no file and no message.
        If Not IsNothing(Selection) Then
            If IsNumeric(Selection) Then
                SelectionID = CInt(Selection)
            End If
        End If
        If SelectionID = 0 Then
            Exit Function
        End If
        Dim xmlBody As String = ""
        Dim Error_ As String = ""
        Dim SPParams As ISAFParams = mSAFConnect.Parent.newISAFParams
        SAFServFunctions.ParamsValue(SPParams, "Name") = "ExportMakseandmikXML"
        ' Parameters are numbered 1 to 4. The first carries the selection ID; the third and fourth
        ' are read back after execution as the XML body and the error text.
        SAFServFunctions.AddSPParams(SPParams, 1, 3, 1, SelectionID, 0)
        SAFServFunctions.AddSPParams(SPParams, 2, 203, 1, "", 0)
        SAFServFunctions.AddSPParams(SPParams, 3, 203, 2, Nothing, 0)
        SAFServFunctions.AddSPParams(SPParams, 4, 203, 2, Nothing, 0)
        mSAFConnect.Execute("ExecuteSP", SPParams)
        xmlBody = SAFServFunctions.ParamsValue(SPParams, "SPParams", "3", "Value")
        Error_ = SAFServFunctions.ParamsValue(SPParams, "SPParams", "4", "Value")
        SPParams = Nothing
        ' The procedure returns only the body, so the declaration is added here. WriteAllText
        ' writes UTF-8 without a BOM, which matches it. The file is written even when Error_ is
        ' not empty.
        xmlBody = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine & xmlBody
        IO.File.WriteAllText(FileName, xmlBody)
        If Err.Number <> 0 Then
            GoTo resh
            Resume
resh:
        End If
        ' Any pending VB error description is captured before On Error Resume Next, so it can be
        ' appended to the procedure's error text.
        ErrDescr = Err.Description
        On Error Resume Next
        ' Empty error output counts as success. With a callback, the status text is cleared and a
        ' localized success box is shown; without one, "Error" is set to "OK" for the caller to
        ' check.
        If Error_ = "" Then
            If Not (mCallback Is Nothing) Then
                ' teade
                mCallback.Notify(124, enuSAFNotifies.StatusText, "", Nothing)
                mCallback.MsgBox(124, UIStrings.SStr(UIStrings.safStrings.msg_ExSuccess), vbOKOnly, "", "", 0)
            Else
                SAFServFunctions.ParamsValue(mProperties, "Error") = "OK"
            End If
        Else
            If Not (mCallback Is Nothing) Then
                mCallback.Notify(124, enuSAFNotifies.StatusText, " ", Nothing)
                mCallback.MsgBox(124, Error_ & vbNewLine & ErrDescr, vbExclamation, "", "", 0)
            Else
                SAFServFunctions.ParamsValue(mProperties, "Error") = Error_ & vbNewLine & ErrDescr
            End If
        End If
        ' The function result is never assigned, so it returns Nothing. The outcome exists only in
        ' the messages or in the "Error" property.
        Err.Clear()
    End Function

    Public Function ImportData(ByVal SAFConnect As SAFTypeLibNET.ISAFConnect, ByVal FileName As String) As Object Implements ISAFImportExportNET.ImportData
    End Function

    Public ReadOnly Property ImportFileMask As String Implements ISAFImportExportNET.ImportFileMask
        Get
            Return ""
        End Get
    End Property

    Public Property Mode As String Implements ISAFImportExportNET.Mode

End Class
