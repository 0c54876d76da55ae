Namespace T4
    Public Enum ExchangePermission
        No
        Yes
        BasedOnAccounts
    End Enum

    ''' <summary>
    ''' Available Report Format - only suffix
    ''' </summary>
    Public Enum ReportFormat
        ''' <summary>
        ''' None is -1, which makes Excel 0, so an unset format reads as Excel. CME is 5.
        ''' </summary>
        None = -1 ' Added ID#8086 - Drop down select None
        Excel
        Csv
        Text
        Xml ' - Not Used
        CME
    End Enum

    Public Enum SimpleWorkOrderColumns
        None
        CMQ
        CMX
        CMP
        CMZ
        CMJ
    End Enum
End Namespace
