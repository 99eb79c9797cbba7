' Stand-in for FenvoRix.Foundation (the maker's framework, which can't be had): the gateway applications an entity is synchronised by, and flag helpers.
Imports System.Runtime.CompilerServices

Namespace FenvoRix.Foundation

    ''' <summary>
    ''' The outside applications (gateways) that synchronise entities. A flag set: an entity may be
    ''' synchronised by several gateways at once. The files spell some gateways more than one way;
    ''' each spelling is the same flag (VB names ignore case, so TRIBECA_Infinity also serves Tribeca_Infinity).
    ''' </summary>
    <Flags()>
    Public Enum GatewayApplicationEnum As Integer
        NotSet = 0
        None = 0
        Onsite = 1 << 0
        OnSitePremium = 1 << 1
        OnSiteForm = 1 << 2
        ClientPortal = 1 << 3
        DefectCategoryClientPortal = 1 << 4
        Web = 1 << 5
        Inbound = 1 << 6
        Databuild = 1 << 7
        DatabuildGateway = Databuild
        DatabuildArtemisIPC = 1 << 8
        BusinessCraft = 1 << 9
        _BusinessCraft = BusinessCraft
        SapEcmZaldatec = 1 << 10
        SapEcm = SapEcmZaldatec
        SAPECM_Zaldatec = SapEcmZaldatec
        TribecaInfinity = 1 << 11
        TRIBECA_Infinity = TribecaInfinity
        CalberoInfinity = 1 << 12
        AchieveZoho = 1 << 13
        ACHIEVE_Zoho = AchieveZoho
        _AchieveZoho = AchieveZoho
        Zoho = AchieveZoho
        Jalretor = 1 << 14
        Homecorp = 1 << 15
        HalcyonMaximizer = 1 << 16
        ForgeTMS = 1 << 17
        FrontOffice = 1 << 18
        QuickBooksOnline = 1 << 19
        Sugar = 1 << 20
        SageAccounting = 1 << 21
        ConstructMobileGateway = 1 << 22
        CT_DEV = 1 << 23
        CT_PROD = 1 << 24
        CT_WEB = 1 << 25
        CanMOBCN = 1 << 26
        CanWEBCN = 1 << 27
    End Enum

    ''' <summary>Flag helpers for GatewayApplicationEnum: test, add and remove one gateway.</summary>
    Partial Public Module EnumExtensions

        ''' <summary>True when every flag of <paramref name="flag"/> is set in <paramref name="value"/> (and False for no flag).</summary>
        <Extension()>
        Public Function Contains(value As GatewayApplicationEnum, flag As GatewayApplicationEnum) As Boolean
            Return flag <> 0 AndAlso (value And flag) = flag
        End Function

        <Extension()>
        Public Sub Add(ByRef value As GatewayApplicationEnum, flag As GatewayApplicationEnum)
            value = value Or flag
        End Sub

        <Extension()>
        Public Sub Remove(ByRef value As GatewayApplicationEnum, flag As GatewayApplicationEnum)
            value = value And Not flag
        End Sub

    End Module

End Namespace
