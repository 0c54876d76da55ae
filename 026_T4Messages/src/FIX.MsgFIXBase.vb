' Holds the session-header fields shared by every message class built on it, and moves them
' between three forms: tag/value text, parsed tags and XML attributes. A derived class calls
' BaseInitMessageData from its own initialisation to reset every header field to an empty string
' and create a fresh Hops list. That must happen before ParseTag runs, because the hop tags index
' into Hops. BaseBuildMessage picks the header tags and their order from MessageVersion and
' returns them as text, which the derived class puts in front of its body tags. ParseTag consumes
' header tags and returns False for anything else so the derived class can handle it, and
' SaveBaseAttributes writes the same fields into an XML node.
Imports System.Text

Imports System.Xml

Imports T4.Messages.FIXUtil


''' <summary>
''' MustInherit, so it is only used through a concrete message class that supplies the message type
''' and category to one of the two constructors below.
''' </summary>
Public MustInherit Class MsgFIXBase
    Inherits MsgFIXRoot

    ''' <summary>
    ''' Every header value is kept as the raw string taken from, or destined for, the tag text, so
    ''' no numeric, flag or timestamp checking happens in this class. After BaseInitMessageData an
    ''' empty string marks a tag that has not been received or set. MsgType is filled from tag 35 by
    ''' ParseTag, but no BaseBuildMessage branch writes it.
    ''' </summary>
    Public MsgType As String
    Public MsgSeqNum As String
    Public PossDupFlag As String
    Public SenderCompID As String
    Public SenderSubID As String
    Public SendingTime As String
    Public TargetCompID As String
    Public TargetSubID As String
    Public PossResend As String
    Public OrigSendingTime As String
    Public SenderLocationID As String
    Public LastMsgSeqNumProcessed As String
    Public ApplVerID As String
    Public DefaultApplVerID As String

    Public OnBehalfOfCompID As String
    Public OnBehalfOfSubID As String
    Public OnBehalfOfLocationID As String
    Public DeliverToCompID As String
    Public DeliverToSubID As String
    Public DeliverToLocationID As String
    ''' <summary>
    ''' SecureDataLen and XMLDataLen are plain strings set independently of SecureData and XMLData.
    ''' Nothing in this class computes or compares them against the data, so the length that is
    ''' output is whatever value was stored.
    ''' </summary>
    Public SecureData As String
    Public SecureDataLen As String
    Public TargetLocationID As String
    Public XMLDataLen As String
    Public XMLData As String
    Public MessageEncoding As String

    ''' <summary>
    ''' Repeating group of hop entries. ParseTag fills it through GetActive for tags 628 to 630,
    ''' SaveBaseAttributes writes each entry's XML, and only one BaseBuildMessage branch writes it
    ''' as tags.
    ''' </summary>
    Public Hops As GroupList(Of FIXHop)

    Public RequestTime As String
    Public TrdRegTSTimeIn As String
    Public TrdRegTSTimeOut As String
    Public PartitionID As String
    Public CapacityGroupID As String
    Public ApplID As String
    Public ApplSubID As String
    Public ApplMsgID As String
    Public ApplResendFlag As String
    Public LastFragment As String
    Public ContractMonthType As String

    ''' <summary>
    ''' Passes the type and category unchanged to MsgFIXRoot; this class adds no construction logic
    ''' of its own.
    ''' </summary>
    Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory)
        MyBase.New(penMsgType, penCatagory)
    End Sub

    ''' <summary>
    ''' Overload that also passes a Short version number and the raw byte payload unchanged to
    ''' MsgFIXRoot.
    ''' </summary>
    Public Sub New(penMsgType As MessageType, penCatagory As MessageCategory, piMessageVersion As Short, pbData As Byte())
        MyBase.New(penMsgType, penCatagory, piMessageVersion, pbData)
    End Sub

    ''' <summary>
    ''' Resets every header string to empty and replaces Hops with a new empty list, so nothing from
    ''' an earlier use of the object survives. The derived class in this document calls it first in
    ''' InitMessageData, before clearing its own fields. ParseTag dereferences Hops for tags 628 to
    ''' 630 and one BaseBuildMessage branch reads Hops.Count, so both need this to have run first.
    ''' </summary>
    Protected Sub BaseInitMessageData()

        ' marked as Start Of Message.
        MsgType = ""
        MsgSeqNum = ""
        PossDupFlag = ""

        SenderCompID = ""
        SenderSubID = ""
        SendingTime = ""
        TargetCompID = ""
        TargetSubID = ""
        PossResend = ""
        OrigSendingTime = ""
        SenderLocationID = ""
        LastMsgSeqNumProcessed = ""
        ApplVerID = ""
        DefaultApplVerID = ""
        OnBehalfOfCompID = ""
        OnBehalfOfSubID = ""
        OnBehalfOfLocationID = ""
        DeliverToCompID = ""
        DeliverToSubID = ""
        DeliverToLocationID = ""
        SecureData = ""
        SecureDataLen = ""
        TargetLocationID = ""
        XMLDataLen = ""
        XMLData = ""
        MessageEncoding = ""

        ' A new list object is assigned rather than the old one being emptied, so any other
        ' reference to the previous list keeps its entries.
        Hops = New GroupList(Of FIXHop)

        RequestTime = ""
        TrdRegTSTimeIn = ""
        TrdRegTSTimeOut = ""
        PartitionID = ""
        CapacityGroupID = ""
        ApplID = ""
        ApplSubID = ""
        ApplMsgID = ""
        ApplResendFlag = ""
        LastFragment = ""
        ContractMonthType = ""

    End Sub

    ''' <summary>
    ''' Returns the header part of the message as text. The tag set and the tag order are chosen
    ''' entirely by MessageVersion, and AddTag appends to the builder in call order, so the order of
    ''' calls inside a branch is the order of tags in the output. The last AddTag argument is chosen
    ''' per tag and differs between branches for the same field: tag 43 gets False in one branch and
    ''' True in every other branch that writes it. Copy it with care when adding a version. A
    ''' version with no Case here produces an empty string after an error trace.
    ''' </summary>
    Protected Function BaseBuildMessage() As String
        Dim oBuf As StringBuilder = New StringBuilder()

        ' 35 - need to go at the start so done in base object

        Select Case CType(MessageVersion, FixMessageVersion)
            ' Sender and target identifiers come before the sequence number here. This is one of
            ' three branches that write OnBehalfOfLocationID (144).
            Case FixMessageVersion.ICE
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "57", TargetSubID, False)
                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "50", SenderSubID, False)
                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "97", PossResend, True)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "115", OnBehalfOfCompID, True)
                AddTag(oBuf, "116", OnBehalfOfSubID, True)
                AddTag(oBuf, "144", OnBehalfOfLocationID, True)

            ' Tags are written in ascending numeric order. This is the only branch that writes
            ' RequestTime (5979), and it writes both location identifiers plus
            ' LastMsgSeqNumProcessed.
            Case FixMessageVersion.CME
                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "50", SenderSubID, False)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "57", TargetSubID, False)
                AddTag(oBuf, "97", PossResend, True)
                AddTag(oBuf, "122", OrigSendingTime, True)
                AddTag(oBuf, "142", SenderLocationID, False)
                AddTag(oBuf, "143", TargetLocationID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)
                AddTag(oBuf, "5979", RequestTime, True)

            ' Writes no target identifiers and is the only branch that writes ApplVerID (1128). It
            ' is also the one branch that passes False for PossDupFlag (43).
            Case FixMessageVersion.CME_FIXFAST
                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "43", PossDupFlag, False)
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "52", SendingTime, False)

                AddTag(oBuf, "1128", ApplVerID, False)
                AddTag(oBuf, "1137", DefaultApplVerID, True)


            ' Sender, target and sequence number lead, then the duplicate, time and resend fields,
            ' with LastMsgSeqNumProcessed last.
            Case FixMessageVersion.LME
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "34", MsgSeqNum, False)

                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "97", PossResend, True)
                AddTag(oBuf, "122", OrigSendingTime, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)


            ' The largest header set. It is the only branch that writes XMLDataLen, XMLData and
            ' MessageEncoding (212, 213, 347) and the hop group. SecureDataLen (90) is written
            ' before SecureData (91), and DefaultApplVerID (1137) is passed False here while the
            ' other branch that writes it passes True.
            Case FixMessageVersion.NADEX
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "115", OnBehalfOfCompID, True)
                AddTag(oBuf, "128", DeliverToCompID, True)

                AddTag(oBuf, "90", SecureDataLen, True)
                AddTag(oBuf, "91", SecureData, True)

                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "142", SenderLocationID, True)
                AddTag(oBuf, "57", TargetSubID, True)
                AddTag(oBuf, "143", TargetLocationID, True)
                AddTag(oBuf, "116", OnBehalfOfSubID, True)
                AddTag(oBuf, "144", OnBehalfOfLocationID, True)
                AddTag(oBuf, "129", DeliverToSubID, True)
                AddTag(oBuf, "145", DeliverToLocationID, True)

                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "97", PossResend, True)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "122", OrigSendingTime, True)

                AddTag(oBuf, "212", XMLDataLen, True)
                AddTag(oBuf, "213", XMLData, True)
                AddTag(oBuf, "347", MessageEncoding, True)

                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)
                AddTag(oBuf, "1137", DefaultApplVerID, False)

                ' The hop group is emitted only when at least one hop exists. The count tag 627
                ' comes first, then 628, 629 and 630 for each hop in list order. With two hops the
                ' output is 627 with value 2 followed by two 628/629/630 triples; with an empty
                ' list nothing is written.
                If Hops.Count > 0 Then
                    AddTag(oBuf, "627", CStr(Hops.Count), False)
                    For Each oNextHop As FIXHop In Hops
                        AddTag(oBuf, "628", oNextHop.HopCompID, False)
                        AddTag(oBuf, "629", oNextHop.HopSendingTime, False)
                        AddTag(oBuf, "630", oNextHop.HopRefID, False)
                    Next
                End If

            ' Short header. Sender and target lead, OnBehalfOfCompID comes before the sequence
            ' number and sending time, and SenderSubID and SenderLocationID come last. No
            ' duplicate or resend flags are written.
            Case FixMessageVersion.CBOE
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "115", OnBehalfOfCompID, True)
                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "142", SenderLocationID, True)

            Case FixMessageVersion.CFEBats
                ' this doesn't look in spec order - but should be.

                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "50", SenderSubID, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "57", TargetSubID, False)
                AddTag(oBuf, "34", MsgSeqNum, False)

                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "52", SendingTime, False)
                ' OrigSendingTime is passed False in this branch, while every other branch that
                ' writes tag 122 passes True.
                AddTag(oBuf, "122", OrigSendingTime, False)
                AddTag(oBuf, "115", OnBehalfOfCompID, True)
                AddTag(oBuf, "116", OnBehalfOfSubID, True)

                AddTag(oBuf, "128", DeliverToCompID, True)
                AddTag(oBuf, "129", DeliverToSubID, True)

                AddTag(oBuf, "142", SenderLocationID, True)

            ' Sequence number and sending time lead, ahead of the sender and target identifiers,
            ' followed by the two duplicate/resend flags.
            Case FixMessageVersion.LiffeUTP
                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "97", PossResend, True)

            ' Starts with the same four tags in the same order as the branch above, then adds the
            ' routing identifiers grouped by company, sub and location level.
            Case FixMessageVersion.Fidessa
                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "56", TargetCompID, False)

                AddTag(oBuf, "115", OnBehalfOfCompID, True)
                AddTag(oBuf, "128", DeliverToCompID, True)

                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "57", TargetSubID, True)
                AddTag(oBuf, "142", SenderLocationID, True)
                AddTag(oBuf, "143", TargetLocationID, True)

                AddTag(oBuf, "116", OnBehalfOfSubID, True)
                AddTag(oBuf, "129", DeliverToSubID, True)

                AddTag(oBuf, "144", OnBehalfOfLocationID, True)
                AddTag(oBuf, "145", DeliverToLocationID, True)

                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "97", PossResend, True)

                AddTag(oBuf, "122", OrigSendingTime, True)

            ' This branch writes SecureData (91) before SecureDataLen (90), the reverse of the
            ' other branch that writes both.
            Case FixMessageVersion.T4
                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "142", SenderLocationID, True)
                AddTag(oBuf, "143", TargetLocationID, True)
                AddTag(oBuf, "57", TargetSubID, True)
                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "97", PossResend, True)
                AddTag(oBuf, "122", OrigSendingTime, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)
                AddTag(oBuf, "91", SecureData, True)
                AddTag(oBuf, "90", SecureDataLen, True)

            ' Every case from here through the last of these versioned values writes the same four
            ' tags, 34, 49, 50 and 369, all passed True, and none writes TargetCompID. Each enum
            ' value needs its own Case. A value that is not listed falls through to Case Else and
            ' produces no header.
            Case FixMessageVersion.EurexEDS
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI25
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI25
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) '  no tag 56 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI40
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI40
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI50
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI50
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS50
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI60
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 Version 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI60
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 Version 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS60
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 Version 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI61
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 Version 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS61
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56 Version 2.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI70
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI70
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS70
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI71
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 7.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI71
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 7.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS71
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 7.1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI80
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 8,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI80
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 8,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS80
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 8,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI81
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 8,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI81
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 8,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS81
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 8,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI90
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 9,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI90
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 9,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS90
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 9,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI91
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 9,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI91
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 9,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS91
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 9,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI100
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 10,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI100
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 10,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS100
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 10,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI101
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 10,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI101
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 10,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS101
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 10,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI110
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 11,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI110
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 11,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS110
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 11,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI111
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 11,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI111
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 11,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS111
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 11,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI120
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 12,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI120
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 12,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS120
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 12,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI121
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 12,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI121
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 12,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS121
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 12,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI130
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 13,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI130
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 13,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS130
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 13,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI131
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 13,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexRDI131
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 13,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEDS131
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 13,1
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            Case FixMessageVersion.EurexEMDI140
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 14,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            ' The last of the identical four-tag branches described above.
            Case FixMessageVersion.EurexEDS140
                AddTag(oBuf, "34", MsgSeqNum, True)
                AddTag(oBuf, "49", SenderCompID, True) ' no tag 56, version 14,0
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            ' Returns to a full session header: sequence number and company identifiers first,
            ' then the on-behalf-of and deliver-to companies, then the duplicate, resend and
            ' timing fields and LastMsgSeqNumProcessed.
            Case FixMessageVersion.EuronextOptiq
                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "115", OnBehalfOfCompID, True)
                AddTag(oBuf, "128", DeliverToCompID, True)
                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "97", PossResend, True)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "122", OrigSendingTime, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            ' Ascending numeric tag order. Routing appears only at sub and location level, with no
            ' OnBehalfOfCompID or DeliverToCompID.
            Case FixMessageVersion.QST
                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "116", OnBehalfOfSubID, True)
                AddTag(oBuf, "129", DeliverToSubID, True)
                AddTag(oBuf, "142", SenderLocationID, True)
                AddTag(oBuf, "143", TargetLocationID, True)

            ' Ascending numeric tag order covering sub identifiers, resend fields, both company
            ' routing tags and both location identifiers, but not LastMsgSeqNumProcessed.
            Case FixMessageVersion.MIAX
                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "50", SenderSubID, True)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "57", TargetSubID, True)
                AddTag(oBuf, "97", PossResend, True)
                AddTag(oBuf, "115", OnBehalfOfCompID, True)
                AddTag(oBuf, "122", OrigSendingTime, True)
                AddTag(oBuf, "128", DeliverToCompID, True)
                AddTag(oBuf, "142", SenderLocationID, True)
                AddTag(oBuf, "143", TargetLocationID, True)

            ' Sequence number, sender, sending time and target first, then company routing, the
            ' duplicate and resend fields, and LastMsgSeqNumProcessed last.
            Case FixMessageVersion.Kalshi
                AddTag(oBuf, "34", MsgSeqNum, False)
                AddTag(oBuf, "49", SenderCompID, False)
                AddTag(oBuf, "52", SendingTime, False)
                AddTag(oBuf, "56", TargetCompID, False)
                AddTag(oBuf, "115", OnBehalfOfCompID, True)
                AddTag(oBuf, "128", DeliverToCompID, True)
                AddTag(oBuf, "43", PossDupFlag, True)
                AddTag(oBuf, "97", PossResend, True)
                AddTag(oBuf, "122", OrigSendingTime, True)
                AddTag(oBuf, "369", LastMsgSeqNumProcessed, True)

            ' An unlisted version is only traced, not thrown. The caller still receives an empty
            ' header, and the derived class then appends its body to it.
            Case Else
                Tracing.ErrorTrace("MsgFixBase.BaseBuildMessage(), Message header not set for Fix message version {0}.", MessageVersion)
        End Select

        Return oBuf.ToString()
    End Function

    ''' <summary>
    ''' Stores a header tag's value and returns True, or returns False for any tag it does not
    ''' recognise so the derived override can try its own fields. The derived class calls this
    ''' first, so a tag number handled here can never reach a derived field. A repeated tag
    ''' overwrites the earlier value, and values are kept exactly as received.
    ''' </summary>
    Protected Overrides Function ParseTag(piTag As Integer, psValue As String) As Boolean

        Select Case piTag
            ' fix header tags
            Case 35 ' MsgType
                MsgType = psValue
            Case 34 ' MsgSeqNum
                MsgSeqNum = psValue
            Case 43 ' PossDupFlag
                PossDupFlag = psValue
            Case 49 ' SenderCompID
                SenderCompID = psValue
            Case 50 ' SenderSubID
                SenderSubID = psValue
            Case 52 ' SendingTime
                SendingTime = psValue
            Case 56 ' TargetCompID
                TargetCompID = psValue
            Case 57 ' TargetSubID
                TargetSubID = psValue
            Case 97 ' PossResend
                PossResend = psValue
            Case 122 'OrigSendingTime
                OrigSendingTime = psValue
            Case 369 ' LastMsgSeqNumProcessed
                LastMsgSeqNumProcessed = psValue
            Case 1128 ' ApplVerID
                ApplVerID = psValue
            Case 1137 ' defaultApplVerID
                DefaultApplVerID = psValue
            Case 115 ' OnBehalfOfCompID
                OnBehalfOfCompID = psValue
            Case 116 ' OnBehalfOfSubID
                OnBehalfOfSubID = psValue
            Case 144 ' OnBehalfOfLocationID 
                OnBehalfOfLocationID = psValue
            Case 128 ' DeliverToCompID 
                DeliverToCompID = psValue
            Case 129 ' DeliverToSubID
                DeliverToSubID = psValue
            Case 145 ' DeliverToLocationID
                DeliverToLocationID = psValue
            ' The value is kept as the received string, and that same string is what
            ' SaveBaseAttributes stores.
            Case 91 ' SecureData (binary) 
                SecureData = psValue
            Case 90 ' SecureDataLen
                SecureDataLen = psValue
            ' Tags 142 and 143 map to the sender and target location fields, matching the numbers
            ' BaseBuildMessage writes for them.
            Case 142
                SenderLocationID = psValue
            Case 143
                TargetLocationID = psValue
            Case 212 'xml len
                XMLDataLen = psValue
            Case 213 ' xml data
                XMLData = psValue
            Case 347
                MessageEncoding = psValue

            ' Each hop field is written into whatever entry Hops.GetActive returns for the tag
            ' number, so how successive hops are told apart is decided there. Hops must already
            ' exist, which BaseInitMessageData ensures.
            Case 628
                Hops.GetActive(piTag).HopCompID = psValue
            Case 629
                Hops.GetActive(piTag).HopSendingTime = psValue
            Case 630
                Hops.GetActive(piTag).HopRefID = psValue

            ' FixFastTemplate is read here and saved first by SaveBaseAttributes, but no
            ' BaseBuildMessage branch writes it.
            Case 28500 '-> 'FixFastTemplate'
                FixFastTemplate = psValue
            Case 5979
                RequestTime = psValue
            ' From here to tag 33865 the values are parsed and saved to XML, but no
            ' BaseBuildMessage branch writes them back as tags.
            Case 21002
                TrdRegTSTimeIn = psValue
            Case 21003
                TrdRegTSTimeOut = psValue
            Case 5948
                PartitionID = psValue
            Case 25246
                CapacityGroupID = psValue
            Case 1180
                ApplID = psValue
            Case 28727
                ApplSubID = psValue
            Case 28704
                ApplMsgID = psValue
            Case 1352 ' ApplResendFlag
                ApplResendFlag = psValue
            Case 893 ' LastFragment
                LastFragment = psValue
            Case 33865
                ContractMonthType = psValue

            ' Accepted so the count is not reported as unknown. The count written on output always
            ' comes from Hops.Count, not from this received value.
            Case 627
                ' NoHops count, nothing to store

            Case Else
                ' False tells the caller that the tag is not a header tag, so it can be offered to
                ' the derived fields.
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Writes FixFastTemplate and every header string field as attributes on the given node, named
    ''' after the fields. It then lets each hop append its own XML to the same node. The derived
    ''' BuildMessageXML calls it before adding body attributes, so header attributes come first.
    ''' </summary>
    Protected Sub SaveBaseAttributes(poRoot As XmlNode)

        XMLUtil.SaveAttribute(poRoot, "FixFastTemplate", FixFastTemplate, False)

        ' marked as Start Of Message.
        XMLUtil.SaveAttribute(poRoot, "MsgType", MsgType, False)
        XMLUtil.SaveAttribute(poRoot, "MsgSeqNum", MsgSeqNum, False)
        XMLUtil.SaveAttribute(poRoot, "PossDupFlag", PossDupFlag, False)

        XMLUtil.SaveAttribute(poRoot, "SenderCompID", SenderCompID, False)
        XMLUtil.SaveAttribute(poRoot, "SenderSubID", SenderSubID, False)
        XMLUtil.SaveAttribute(poRoot, "SendingTime", SendingTime, False)
        XMLUtil.SaveAttribute(poRoot, "TargetCompID", TargetCompID, False)
        XMLUtil.SaveAttribute(poRoot, "TargetSubID", TargetSubID, False)
        XMLUtil.SaveAttribute(poRoot, "PossResend", PossResend, False)
        XMLUtil.SaveAttribute(poRoot, "OrigSendingTime", OrigSendingTime, False)
        XMLUtil.SaveAttribute(poRoot, "SenderLocationID", SenderLocationID, False)
        XMLUtil.SaveAttribute(poRoot, "LastMsgSeqNumProcessed", LastMsgSeqNumProcessed, False)
        XMLUtil.SaveAttribute(poRoot, "ApplVerID", ApplVerID, False)
        XMLUtil.SaveAttribute(poRoot, "DefaultApplVerID", DefaultApplVerID, False)
        XMLUtil.SaveAttribute(poRoot, "OnBehalfOfCompID", OnBehalfOfCompID, False)
        XMLUtil.SaveAttribute(poRoot, "OnBehalfOfSubID", OnBehalfOfSubID, False)
        XMLUtil.SaveAttribute(poRoot, "OnBehalfOfLocationID", OnBehalfOfLocationID, False)
        XMLUtil.SaveAttribute(poRoot, "DeliverToCompID", DeliverToCompID, False)
        XMLUtil.SaveAttribute(poRoot, "DeliverToSubID", DeliverToSubID, False)
        XMLUtil.SaveAttribute(poRoot, "DeliverToLocationID", DeliverToLocationID, False)
        XMLUtil.SaveAttribute(poRoot, "SecureData", SecureData, False)
        XMLUtil.SaveAttribute(poRoot, "SecureDataLen", SecureDataLen, False)
        XMLUtil.SaveAttribute(poRoot, "TargetLocationID", TargetLocationID, False)
        XMLUtil.SaveAttribute(poRoot, "XMLDataLen", XMLDataLen, False)
        XMLUtil.SaveAttribute(poRoot, "XMLData", XMLData, False)
        XMLUtil.SaveAttribute(poRoot, "MessageEncoding", MessageEncoding, False)

        XMLUtil.SaveAttribute(poRoot, "RequestTime", RequestTime, False)
        XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeIn", TrdRegTSTimeIn, False)
        XMLUtil.SaveAttribute(poRoot, "TrdRegTSTimeOut", TrdRegTSTimeOut, False)
        XMLUtil.SaveAttribute(poRoot, "PartitionID", PartitionID, False)
        XMLUtil.SaveAttribute(poRoot, "CapacityGroupID", CapacityGroupID, False)
        XMLUtil.SaveAttribute(poRoot, "ApplID", ApplID, False)
        XMLUtil.SaveAttribute(poRoot, "ApplSubID", ApplSubID, False)
        XMLUtil.SaveAttribute(poRoot, "ApplMsgID", ApplMsgID, False)
        XMLUtil.SaveAttribute(poRoot, "ApplResendFlag", ApplResendFlag, False)
        XMLUtil.SaveAttribute(poRoot, "LastFragment", LastFragment, False)
        XMLUtil.SaveAttribute(poRoot, "ContractMonthType", ContractMonthType, False)

        ' Hop XML is added in list order after all header attributes; an empty list adds nothing.
        For Each oHop As FIXHop In Hops
            oHop.AddMessageXML(poRoot)
        Next
    End Sub

End Class
