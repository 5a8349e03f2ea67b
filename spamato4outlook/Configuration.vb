Module Configuration
    '
    ' Spamato!
    '
    Public Const Version = "0.99.9"

    '
    ' The spamato launcher (server) listens to this port on the local machine.
    '
    Public Const ServerPort = 7998
    '
    ' The spamato server constantly runs on this address.
    '
    Public Const ServerAddress = "localhost"

    '
    ' the shutdown timer is very save. If you change this make shure you still
    ' have at least this much seconds to do anything at program start
    ' on the other hand: 30 seconds is REALLY BORING
    '
    Public Const ShutdownTimer = 30000  'millis before the spamato server shuts down when not needed

    '
    ' DO NOT FOOL AROUND BELOW!
    '
    ' Stuff for the addon --------->
    ' The name of the spamato config file (xml data)
    '
    Public Const ADDONCONFIG_NAME = "outlook.addon.config"
    Public Const PLUGINCONFIG_FOLDER = ".spamato"
    Public Const DEFAULT_PLUGINS_DIR = "plugins"
    Public Const SYSTEM_PROPERTY_SPAMATO_CONFIG = "spamato.confighome"

    '
    ' No access needed -------->
    '
    Public Const COMMAND_BAR_NAME = "SPAMATO"

    '
    ' The spamato launcher executable (see configuration in XML data)
    Public Const LAUNCHER_FILE_NAME = "spamato.exe"

    Public Const KEY_TOOLBAR_POS = "toolbar.pos"
    Public Const KEY_TOOLBAR_LEFT = "toolbar.left"
    Public Const KEY_TOOLBAR_ROWINDEX = "toolbar.rowindex"
    Public Const KEY_TOOLBAR_TOP = "toolbar.top"
    Public Const KEY_WATCHED_FOLDERS = "watchedFolders"
    Public Const KEY_FIRST_START_FINISHED = "firstStart.finished"
    ''' <summary>
    ''' BrowserUtil reads this same "browser" key.
    ''' </summary>
    Public Const KEY_BROWSER = "browser"
    Public Const MESSAGE_RESULT_SPAM = "spam"
    Public Const MESSAGE_RESULT_GOOD = "good"
    Public Const MESSAGE_RESULT_ILLEGAL = "illegalmessage"
    Public Const MESSAGE_RESULT_OK = "ok"
    Public Const USER_MAIL_ADDRESS_ELEMENT = "address"

    Public Const SPAMATO_FOLDER_NAME As String = "spamato"
    ''' <summary>
    ''' Evaluates to "s4o_0.99.9".
    ''' </summary>
    Public Const OUTLOOK_ADDIN_CLIENT_ID As String = "s4o_" & Configuration.Version
    Public Const SPAMATO_LOCK_PORT As String = "7999"
    Public Const STAT_UPDATE_INTERVAL_MS As Integer = 1000 * 60 * 1 '1 min
    ''' <summary>
    ''' A tick is 100 ns, i.e. 10,000 per ms, which gives CHECK_INTERVAL_TICKS.
    ''' </summary>
    Public Const CHECK_INTERVAL_MS As Integer = 1000 * 10 ' 10 sec
    ' 10*(10*1000) = 10^8 ticks
    Public Const CHECK_INTERVAL_TICKS As Long = CHECK_INTERVAL_MS * 10 * 1000
    ''' <summary>
    ''' 3,600,000 ms × 10,000 = 36,000,000,000 ticks. This exceeds Integer, hence the L suffixes.
    ''' </summary>
    Public Const RECHECK_INTERVAL_TICKS As Long = 60L * 60L * 1000L * 10L * 1000L '1h

    ''' <summary>
    ''' 3,600,000 ms, which still fits in Integer.
    ''' </summary>
    Public Const MAX_MS_TO_WAIT_FOR_LOCAL_SERVER As Integer = 1000 * 60 * 60 '60 min at the moment

    Public Const CONCURRENT_CHECKS = 50

    ' MAX_USERNAME_CHECK_TICKS = 2min
    Public Const MAX_USERNAME_CHECK_TICKS As Long = 120 * 1000 * 1000 * 10
    ''' <summary>
    ''' MAX_USERNAME_CHECK_TICKS above is 120 s × 10,000,000 = 1,200,000,000, computed in Integer.
    ''' Anything above about 214 s would overflow before reaching Long.
    ''' </summary>
    Public Const USERNAME_WAIT_MS As Integer = 10000 '10 sec waiting each time
    '
    ' some stuff for all the GUI
    '
    Public Enum ButtonIndex
        Configure = 0
        AddOnSettings = 1
        SpamatoSettings = 2
        CheckNow = 3
        Spam = 4
        NoSpam = 5
        Stats = 6
    End Enum

    Public BUTTON_PICTURE_NAMES() As String = {"", "spamato_addon", "spamato", "", "spamato_no", "spamato_ok", "spamato_stats"}
    Public BUTTON_CAPTIONS() As String = {"Config", "Configure Add-On...", "Configure Spamato...", "Check Unread Messages Now", "S&pam", "N&ot Spam", "loading..."}
    Public BUTTON_TOOLTIPS() As String = {"Configure Spamato.", "Change settings of the add-on.", "Change more settings of Spamato.", "Check all unread messages in the watched folders now.", "Report the selected email(s) as spam. (ALT+S)", "The selected email(s) is/are not spam. (ALT+O)", "A short statistic about your emails: #checked/#spam/#reported."}

    Public Enum MESSAGE_TYPE
        Request = 0 'request from client
        Rerequest 'request from client for previous message
        RequestAnswer 'answer on request
        Report 'client says message is spam
        Revoke 'client says that his previous report is false
        ReportRevokeAnswer
        Shutdown 'server should shutdown
        Setup 'client is shy and wants you to test the settings
        ShowStats
        GetStats
        ShortStatsAnswer
        Done
        IllegalMessage
        UserMailAddress
        ConfigPortRequest
        ConfigPortAnswer
        Helo
        Log
        MaxSpamSize
    End Enum
    ''' <summary>
    ''' Indexed by MESSAGE_TYPE, so all 19 entries must follow the enum order. Wire strings differ
    ''' from the names, e.g. ShowStats sends "showstatistics".
    ''' </summary>
    Public MESSAGE_TYPES() As String = {"request", "rerequest", "requestanswer", "report", "revoke", "reportrevokeanswer", "shutdown", "setup", "showstatistics", "getshortstats", "shortstatsanswer", "done", "illegalmessageanswer", "userMailAddress", "configportrequest", "configportanswer", "helo", "log", "max_spam_size"}
End Module
