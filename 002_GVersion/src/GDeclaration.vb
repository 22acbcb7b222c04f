' Declares the shared constants and enumerations for the version tool. These are string codes for
' six workstation kinds, the list of databases, a mode for adding services, and a bit-valued
' workstation type.
Option Strict Off
Option Explicit On

Friend Module GDeclaration
    '20100730
    Public Const CENTRAL_C As String = "0-CEN"
    Public Const AUXCENTRAL_C As String = "1-AUX"
    Public Const INTERCENTRAL_C As String = "2-INT"
    Public Const AUXINTERCENTRAL_C As String = "3-AIC"
    Public Const CASHDESK_C As String = "4-CDK"
    Public Const SLOTMACHINE_C As String = "5-SMC"
    Public Const PCCASHDESKTYPE_C As String = "CashDeskType"
    '20100730

    Public Enum DatabaseEnum
        ''' <summary>
        ''' Each later member takes the next integer, so GStock is 2 and GSafe is 7.
        ''' </summary>
        GGClient = 0
        GGClientLocal
        GStock
        GDTA
        GGRental
        GSale
        GData
        GSafe
    End Enum

    ''' <summary>
    ''' A new array is built on each read, and only these five members are in it.
    ''' </summary>
    Public ReadOnly Property SQLEnabledDatabases() As DatabaseEnum()
        Get
            Return New DatabaseEnum() {DatabaseEnum.GGClient, _
            DatabaseEnum.GDTA, DatabaseEnum.GGRental, DatabaseEnum.GSale, _
            DatabaseEnum.GStock}
        End Get
    End Property

    Enum EAddNewService
        EANSNone = 0
        EANSCompanyDefault = 1
        EANSUserDefault = 2
    End Enum

    ''' <summary>
    ''' Every value is a distinct power of two, from 1 up to 524288, so several types can be
    ''' combined with Or and tested with And.
    ''' </summary>
    Public Enum ECashDeskType
        ECDTCentral = 1
        ECDTAuxCentral = 2
        ECDTInterCentral = 4
        ECDTAuxInterCentral = 8
        ECDTCashDesk = 16
        ECDTSlotMachine = 32
        ECDTBackOffice = 64
        ECTOperationCenter = 128
        ECTeStation = 256
        ECTSelfService = 512
        ECDTCS = 1024
        ECDTLiner = 2048
        ECDTPAD = 4096
        ECDTFBOCP = 8192
        CDTLevel1R1 = 16384
        CDTLevel2R3 = 32768
        ECDTRemoteDevices = 65536
        ECDTBuild37 = 131072
        ECDTMBWS = 262144
        DTD2V = 524288
    End Enum


End Module
