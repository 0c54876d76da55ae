' Identifies each program or service. An optional ServiceTypeAttribute pairs a ServiceType
' category, T4 or Standalone, with a short upper-case code, such as "UH" for UserHandler. Members
' without the attribute, such as API and Simulator, carry no category or code. Values are
' implicit, running from API = 0 up to the last service at 37.
Namespace T4
    ''' <summary>
    ''' List of Applications installed on a device
    ''' </summary>
    Public Enum Application

        ''' <summary>
        ''' None is -1, so API, the next member, is 0 and is what an unset Application field holds;
        ''' Unknown is a second name for None.
        ''' </summary>
        None = -1

        API
        <ServiceTypeAttribute(ServiceType.T4, "UH")>
        UserHandler
        <ServiceTypeAttribute(ServiceType.T4, "AH")>
        AccountHandler
        <ServiceTypeAttribute(ServiceType.T4, "EH")>
        ExchangeHandler
        <ServiceTypeAttribute(ServiceType.T4, "RD")>
        RemoteDataHandler
        <ServiceTypeAttribute(ServiceType.T4, "AL")>
        AccountLoader
        <ServiceTypeAttribute(ServiceType.T4, "IMP")>
        DataImportHandler
        <ServiceTypeAttribute(ServiceType.T4, "LIC")>
        LicenseHandler
        ExchangeMaster
        NewsHandler
        <ServiceTypeAttribute(ServiceType.T4, "WEB")>
        Website
        <ServiceTypeAttribute(ServiceType.T4, "SR")>
        SelfReg
        LetItTrade
        Simulator
        ChartServer
        Billing
        DataExport
        <ServiceTypeAttribute(ServiceType.T4, "SKEW")>
        SkewHandler
        DataExtract
        AutomationHandler
        '///Actionsub is a Service
        <ServiceTypeAttribute(ServiceType.Standalone, "NOTIFICATION")>
        NotificationService
        <ServiceTypeAttribute(ServiceType.Standalone, "LOGIN")>
        LoginService
        <ServiceTypeAttribute(ServiceType.Standalone, "ADMIN")>
        AdminService
        <ServiceTypeAttribute(ServiceType.Standalone, "MARKET")>
        MarketService
        <ServiceTypeAttribute(ServiceType.Standalone, "MARKETDATA")>
        MarketDataService
        <ServiceTypeAttribute(ServiceType.Standalone, "CHART")>
        ChartService
        <ServiceTypeAttribute(ServiceType.T4, "TRACE")>
        TraceHandler
        <ServiceTypeAttribute(ServiceType.Standalone, "ASSISTANT")>
        AssistantService
        <ServiceTypeAttribute(ServiceType.T4, "DUMMY")>
        DummyHandler
        <ServiceTypeAttribute(ServiceType.Standalone, "USER")>
        UserDataService
        <ServiceTypeAttribute(ServiceType.Standalone, "ACCOUNTDATA")>
        AccountDataService
        <ServiceTypeAttribute(ServiceType.Standalone, "USERLICENSESERVICE")>
        UserLicenseService
        <ServiceTypeAttribute(ServiceType.Standalone, "NQS")>
        NetworkQualityService
        <ServiceTypeAttribute(ServiceType.Standalone, "ADMINWEBSITE")>
        AdminWebsite
        <ServiceTypeAttribute(ServiceType.Standalone, "OPS")>
        OpsService
        <ServiceTypeAttribute(ServiceType.Standalone, "WEBAPI")>
        WebApiService
        <ServiceTypeAttribute(ServiceType.Standalone, "DATAIMPORT")>
        DataImportService
        <ServiceTypeAttribute(ServiceType.Standalone, "TRADINGVIEW")>
        TradingViewService
        Unknown = None
        ''' <summary>
        ''' HostUserType is fixed at 47, which leaves 38 to 46 free. Members added before Unknown
        ''' continue from 38, so the tenth such member would also be 47 and share HostUserType's
        ''' value.
        ''' </summary>
        HostUserType = 47
    End Enum
End Namespace
