' Thirty-six module names, implicitly numbered from None = 0 to IT_Infrastructure = 35. No member
' has an explicit value, so inserting one renumbers every later module.
Namespace T4
    Public Enum Modules
        None
        Connectivity
        RealTimityMessaging
        Order
        OMS
        Alerting
        Pricing
        Commissionning
        Charging
        Admin
        Chart
        Compliance
        Integration
        Data_Analytics
        Simulation
        Test_Management
        Deployment
        Customer_Records
        Accounting
        Market_Data_Provisioning
        Survey
        Marketing
        Billing
        Sales
        Refer_Friend
        FCM
        Global_BI
        ICE_FIX
        Account_Management
        Statements
        Education
        Spreader
        Product_Management
        Vendor_Management
        FI
        IT_Infrastructure
    End Enum
End Namespace
