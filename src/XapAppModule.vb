Module XapAppModule
    Public Const PLUGIN_NAME As String = "xapmcsHub"
    Public Const PLUGIN_DEBUG As String = "xapmcsHub Debug"
    Public Const PLUGIN_PROJECT As String = "VB\xapHub"
    Public Const PLUGIN_XAP_UID As String = "FF.00FF:0000"
    Public Const PLUGIN_XAP_SOURCE As String = "branelor.hub"

    Public Const XAP_INI_FILE As String = "branelorXapHub.ini"
    ''' <summary>
    ''' InitXap reads the interface and broadcast settings from this file, in the Config folder
    ''' under the hub path.
    ''' </summary>
    Public Const XAP_INI_MASTER_FILE As String = "branelorXap.ini"
    Public Const XAP_INI_MASTER_GROUP As String = "Interface"
    Public Const GENERAL_GROUP As String = "General"
    ' Message data for SendXap: items separated by cMsgSep, each name cValueSep value; an item
    ' that starts with cSection opens a new section named by the rest of it.
    Public Const cMsgSep As String = Chr(0)
    Public Const cValueSep As String = Chr(1)
    Public Const cSection As String = Chr(2)

    Sub Main()
        Dim hub As New xAPHubMain
        hub.Startup()
    End Sub

End Module
