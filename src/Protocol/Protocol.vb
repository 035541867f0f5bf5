' Gives fixed numbers to the message kinds used for file and upgrader transfers, and to the field
' slots inside a message, so both sides can name fields.
Namespace Protocol

    Public Enum MSGTypes
        Are_Files_Ready = 1
        Files_are_Ready = 2
        Sending_File = 3
        ClientReady = 4
        Files_Not_Ready = 5
        Are_Upgrader_files_Ready = 6
        Upgrader_Files_Are_Ready = 7
        ClientReady_for_Upgrader = 8
        Sending_Upgrader_File = 9
        Upgrade_Files_Not_Ready = 10
        File_Received_OK = 11
        ShutDown_Client_and_StartInstaller = 12
        No_Files_Available = 13
        Wrong_Client_Type = 14
        UploadFail = 15
        UpgradeFile_Received_OK = 16

    End Enum

    ''' <summary>
    ''' Each value is a fixed slot index, so changing a number moves the place where every reader
    ''' looks for that field.
    ''' </summary>
    Public Enum MsgPositions
        MsgType = 0
        Application = 1
        FileName = 2
        Filesize = 3
        TotalUploadSize = 4
        FileVersion = 5
        ByteDataCount = 6
        IsLastfile = 7
        ByteCheck = 8
    End Enum



End Namespace
