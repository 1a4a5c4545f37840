' Declares the HTML Help entry point in hhctrl.ocx and the command codes passed to it as uCommand.
' The module holds no state, so callers pick a command and supply its dwData themselves.
Imports System.Runtime.InteropServices

Namespace ZALBEREX
Module modHtmlHelp

    ''' <summary>
    ''' A Declare with no Ansi or Unicode modifier marshals strings as ANSI, which matches the
    ''' HtmlHelpA alias; the window handle and the data argument are passed as 32-bit Integers.
    ''' </summary>
    Declare Function HtmlHelp _
       Lib "hhctrl.ocx" Alias "HtmlHelpA" _
       (ByVal hwndCaller As Integer, _
        ByVal pszFile As String, _
        ByVal uCommand As Integer, _
        ByVal dwData As Integer) As Integer

    ''' <summary>
    ''' These constants are Short and widen to Integer when passed. HH_DISPLAY_TOPIC and
    ''' HH_HELP_FINDER share the value 0, so either name selects the same command.
    ''' </summary>
    Public Const HH_ALINK_LOOKUP As Short = &H13
    Public Const HH_CLOSE_ALL As Short = &H12
    Public Const HH_DISPLAY_INDEX As Short = 2
    Public Const HH_DISPLAY_SEARCH As Short = 3
    Public Const HH_DISPLAY_TEXT_POPUP As Short = &HE
    Public Const HH_DISPLAY_TOC As Short = 1
    Public Const HH_DISPLAY_TOPIC As Short = 0
    Public Const HH_ENUM_CATEGORY As Short = &H15
    Public Const HH_ENUM_CATEGORY_IT As Short = &H16
    Public Const HH_ENUM_INFO_TYPE As Short = 7
    ''' <summary>
    ''' HH_FTS_DEFAULT_PROXIMITY and HH_MAX_TABS are a search default and a tab limit from the HTML
    ''' Help API, not values for uCommand.
    ''' </summary>
    Public Const HH_FTS_DEFAULT_PROXIMITY As Short = -1
    Public Const HH_GET_LAST_ERROR As Short = &H14
    Public Const HH_GET_WIN_HANDLE As Short = 6
    Public Const HH_GET_WIN_TYPE As Short = 5
    Public Const HH_HELP_CONTEXT As Short = &HF
    Public Const HH_HELP_FINDER As Short = 0
    Public Const HH_INITIALIZE As Short = &H1C
    Public Const HH_KEYWORD_LOOKUP As Short = &HD
    Public Const HH_MAX_TABS As Short = 19
    Public Const HH_PRETRANSLATEMESSAGE As Short = &HFD
    Public Const HH_RESERVED1 As Short = 10
    Public Const HH_RESERVED2 As Short = &HB
    Public Const HH_RESERVED3 As Short = &HC
    Public Const HH_RESET_IT_FILTER As Short = &H17
    Public Const HH_SET_EXCLUSIVE_FILTER As Short = &H19
    Public Const HH_SET_GLOBAL_PROPERTY As Short = &HFC
    Public Const HH_SET_INCLUSIVE_FILTER As Short = &H18
    Public Const HH_SET_INFO_TYPE As Short = 8
    Public Const HH_SET_WIN_TYPE As Short = 4
    Public Const HH_SYNC As Short = 9
    Public Const HH_TP_HELP_CONTEXTMENU As Short = &H10
    Public Const HH_TP_HELP_WM_HELP As Short = &H11
    Public Const HH_UNINITIALIZE As Short = &H1D

End Module
End Namespace
