' Keeps the plugin's interface texts in English and Estonian and returns them by ID in the host's
' current language. LoadSAFStrings must run first, because it sizes the table and fills each ID
' through Map_Str. After that, SStr looks a text up, falls back to English, and replaces its %s
' marks with the arguments it is given.
Option Compare Text
Imports Mellaria.SAF.ServFunctions
Imports Mellaria.SAF.SAFTypeLibNET
Module UIStrings
    ''' <summary>
    ''' Rows are indexed by safStrings values and columns by language values; the table stays
    ''' Nothing until LoadSAFStrings runs.
    ''' </summary>
    Private strArray(,) As String
    Sub LoadSAFStrings()
        ReDim strArray(safStrings.str_Last, SAFLanguageEnum.Russian)

        Map_Str(safStrings.strTSDFileMask, "TSD File (*%s.xml)|*%s.xml",
                "TSD aruanne (*%s.xml)|*%s.xml")
        Map_Str(safStrings.strMakseandmikMask, "Makseandmik (*%s.xml)|*%s.xml",
                "Makseandmik (*%s.xml)|*%s.xml")
        Map_Str(safStrings.strTVLFileMask, "TVL (*%s.xml)|*%s.xml",
                "Töövõimetuslehed (*%s.xml)|*%s.xml")
        Map_Str(safStrings.msg_ExSuccess, "Data exported successfully",
                "Andmete eksport lõppes edukalt")
        Map_Str(safStrings.msg_OverwriteFile, "File already exists. Overwrite?",
                "Selline fail on juba olemas, kas kirjutada üle?")
        Map_Str(safStrings.msg_FolderNotFound, "TSD persons folder not found",
                "TSD isikute andmete kaust on vale")
        Map_Str(safStrings.str_ExpDataError, "Error on data export",
                "Viga andmete ekspordil")
        Map_Str(safStrings.str_ErrXML, "Invalid XML structure",
                "Vigane XMLi struktuur")

        Map_Str(safStrings.str_ErrOpenFile, "Error on open file!",
                "Vigane faili avamisel!")
    End Sub
    Public Enum safStrings
        str_First
        strTSDFileMask
        strMakseandmikMask
        strTVLFileMask
        msg_ExSuccess
        msg_OverwriteFile
        msg_FolderNotFound
        str_ExpDataError
        str_ErrXML
        str_ErrOpenFile
        str_Last
    End Enum

    Function SStr(ByVal sID As safStrings, ParamArray Params() As Object) As String
        Dim s_res As String = ""
        ' Only IDs between str_First and str_Last are accepted, so those two give an empty string.
        If sID > safStrings.str_First AndAlso sID < safStrings.str_Last Then
            ' A language outside the English to Russian range, or an empty entry for it, falls
            ' back to the English text.
            If SAFLang >= SAFLanguageEnum.English AndAlso SAFLang <= SAFLanguageEnum.Russian Then
                s_res = strArray(sID, SAFLang)
            End If
            If Len(s_res) = 0 Then s_res = strArray(sID, SAFLanguageEnum.English)
            ' Called with no arguments, SStr returns the template with its %s marks left
            ' unchanged.
            If UBound(Params) >= 0 Then
                ' The Text compare method means "%S" also counts as a mark.
                Dim Pieces() As String = Split(s_res, "%s", Compare:=CompareMethod.Text)
                s_res = ""
                Dim ic As Integer
                Dim iParams As Integer = UBound(Params)
                ' The loop runs to whichever is longer, the pieces or the arguments, so no text is
                ' lost from either.
                If UBound(Pieces) > iParams Then iParams = UBound(Pieces)
                For ic = 0 To iParams
                    If ic <= UBound(Pieces) Then
                        s_res &= Pieces(ic)
                    End If
                    ' Arguments beyond the number of marks are appended at the end. Marks without
                    ' an argument are simply dropped.
                    If ic <= UBound(Params) Then s_res &= Convert.ToString(Params(ic))
                Next
            End If
        Else
            s_res = ""
        End If

        Return s_res

    End Function
    Private Sub Map_Str(ByRef sID As safStrings, ByRef s_Eng As String, ByRef s_Est As String,
                        Optional ByRef s_Rus As String = "")

        strArray(sID, SAFLanguageEnum.English) = s_Eng
        ' Empty translations are stored as the English text. Russian is never passed here, so
        ' every Russian entry holds English.
        strArray(sID, SAFLanguageEnum.Estonian) = If(Len(s_Est) > 0, s_Est, s_Eng)
        strArray(sID, SAFLanguageEnum.Russian) = If(Len(s_Rus) > 0, s_Rus, s_Eng)
    End Sub

End Module
