''' <summary>
''' Event ids of the session audit, as Logger stores them: 1004 to 1006 are the sessions found at
''' start, 1008 and 1020 to 1040 close the connection row (1036 only finds it by SessionID), and
''' each id has its "Event" text in SolidAuditTS.Resource.
''' </summary>
Public Enum LogType
    vbLogTS_SessionConnectOk = 1000
    vbLogTS_ListSessionConnected = 1004
    vbLogTS_ListSessionActive = 1005
    vbLogTS_ListSessionDisconnected = 1006
    vbLogTS_SessionLogOn_Ok = 1007
    vbLogTS_SessionConnectOk4 = 1008
    vbLogTS_SessionDisconnect_Ok = 1020
    vbLogTS_SessionLogOff_Ok = 1030
    vbLogTS_SessionLogOff_Disconnect_Ok = 1031
    vbLogTS_SessionLogOff_TakeControl_Ok = 1032
    vbLogTS_SessionConnectOk_TakeControl = 1036
    vbLogTS_DB_Integrity = 1040
End Enum
