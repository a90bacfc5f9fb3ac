namespace SOLTEDOR.Enums.Firmware
{
    /// <summary>
    /// Zugriffsrechte, die ein Dialog braucht (SoltedorDialog.MinAccessRights); sie gehen nie über die Leitung.
    /// Die Namen stammen aus mehreren Rechte-Schemata. Bekannt ist nur: die "keine Rechte"-Namen sind 0 und
    /// die Dialoge setzen einzelne Kombinationen als Zahl (707, 767, 579). Die übrigen Werte sind nicht bekannt;
    /// jeder Name hat hier sein eigenes Bit, All setzt alle.
    /// </summary>
    [System.Flags]
    public enum SoltedorDialogAccessRightFlags : long
    {
        None = 0,
        NoRight = 0,
        NoRights = 0,
        NoAccessRights = 0,
        NoAccessAllowed = 0,

        Master = 1L << 0,
        Service = 1L << 1,
        Confidential = 1L << 2,
        SecureIdentNoConfidentAESAccess = 1L << 3,

        FromMedium = 1L << 4,
        FromIol = 1L << 5,
        FromConnector = 1L << 6,
        FromInternet = 1L << 7,

        MaxStatusUser = 1L << 8,
        MaxStatusService = 1L << 9,
        SourceAnyPaketserver = 1L << 10,
        SourceSpecificPaketserver = 1L << 11,
        AlwaysAllowResponse = 1L << 12,

        Client0 = 1L << 13,
        Client1 = 1L << 14,
        Client3 = 1L << 15,
        Client6 = 1L << 16,
        Lmsi = 1L << 17,

        AppCanWrite = 1L << 18,
        MasterCanWrite = 1L << 19,
        InstallerCanWrite = 1L << 20,
        CompanyCanWrite = 1L << 21,

        LocalCommunication = 1L << 22,
        BluetoothCommunication = 1L << 23,
        WirelessCommunication = 1L << 24,
        PointToPointCommunication = 1L << 25,
        BasicEventMgmtRight = 1L << 26,
        BasicParameterMgmtRight = 1L << 27,
        ConnectCasingProhibited = 1L << 28,

        Readable = 1L << 29,
        Writable = 1L << 30,
        AccessibleOnOEMChannel = 1L << 31,
        AccessibleOnManuChannel = 1L << 32,
        AccessibleOnUnRegisteredChannel = 1L << 33,
        ForcedOperationPossible = 1L << 34,
        AnyoneCanRead = 1L << 35,

        Terminal = 1L << 36,
        PortableReader_3 = 1L << 37,
        DeviceThatSignsChallenges = 1L << 38,
        Desktop = 1L << 39,

        BackdoorHost = 1L << 40,
        BackdoorKeyDrive = 1L << 41,
        PcWithManage = 1L << 42,

        Ausloeser = 1L << 43,
        Parameter = 1L << 44,
        Admin = 1L << 45,
        Wartung = 1L << 46,

        All = ~0L
    }
}
