''' <summary>
''' Sections of the program's texts and kinds of the messages a job reports through
''' GaltaRel.Helper.Connection. Callers also pass raw numbers: 12 for Folder, 1 for General and,
''' as a connection type, 1 for Status. A module, so files that import PRIBENIXCommon name the
''' enums unqualified.
''' </summary>
Public Module Helper

    ''' <summary>
    ''' Section of the program's texts (SoftFunctions.SI) a message comes from.
    ''' </summary>
    Public Enum Messkeys
        empty = 0
        General = 1
        Application
        Browser
        Cryptography
        DataClear
        Errors
        FTP
        FileTools
        Functions
        GetInputFromUser
        Info
        Folder = 12
        Information
        Library
        Log
        Message_error
        Message_question
        Progress
        Prompt
        Question
        Reports
        Status
        Warning
        Warnings
        errorstatus
        lowPass
    End Enum

    ''' <summary>
    ''' What a message is for: where the host shows it or what it asks of the host.
    ''' </summary>
    Public Enum ConnectionTypes
        General = 0
        Status = 1
        Abort
        Cancel
        Completed
        Control_Status
        Cryptography
        DataTransfer
        De_haba
        [Error]
        ErrorMessage
        ErrorStatus
        Errors
        Explorer
        FTP
        FileIsNotArchive
        FileSystem
        Info
        InfoStatus
        Information
        Instatus
        LoadingFinished
        LoadingItems
        LocalHost
        MessageBox
        Message_error
        Message_info
        OnlyOk
        OperationAborted
        PasswordRequest
        ProgressControl
        ProgressValue
        Security
        SendMessageToMain
        ShowConsoleWithMessages
        ShowIcon
        ShowMessageForm
        ShowSaltForm
        ShowingContents
        System
        Validation
        Warning
        Warnings
        YesNo
        bottomlabel
        labelstat
        progress
        statuslabel
        toplabel
    End Enum

End Module
