''' <summary>
''' Keys (BEZ) of the XNSystem settings the host reads; callers use the member name as key text.
''' </summary>
Public Enum enumXNSysCfg
    iname
    tudp
    udplisten
    tdb
    targetrouter
    routerport
    router_istaktiv
    router_allowednetworks
    router_connection_is_secure
    AllowedCrossNetworks
    redundanz_ip
    email_box
    email_host
    email_pass
    email_port
    email_ssl
    email_user
    sms_user
    sms_pwd
    sms_custid
    dbstack_ConsumeLoopDelayMS
    dbstack_GroupData
    dbstack_UseExecuteBlocks
    dbstack_WaitingForCancelDelayMS
    cancmiread_aktiv
    cancmiread_port
    cancmiwrite_aktiv
    cancmiwrite_port
    cancmiwrite_resendinterval
    NModBusMaster_aktiv
    NModBusSlave_aktiv
    OPCClient_activ
    SNMPManager_activ
    wetter_istaktiv
    wetter_interval
    CPUUsageInterval
    DBCleaner_istaktiv
    userauthtype
    ldaphost
    ldapport
    azure_ad_configjson
    azure_ad_scopes
    macrocode
    fehlerprotokoll
End Enum
