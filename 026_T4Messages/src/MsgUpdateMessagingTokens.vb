Imports System.IO
Imports System.Text
Imports System.Xml

Public Class MsgUpdateMessagingTokens : Inherits Message

  ''' <summary>
  ''' Version 2 added the Users list, and ParseMessageBytes reads it only when MessageVersion &gt;
  ''' 1.
  ''' </summary>
  Private Const mciMessageVersion As Short = 2

  ''' <summary>
  ''' Pass list of accounts which have logged into trade console (weighing upon certain business conditions).
  ''' This account list can then be used for sending Push notifications to this account
  ''' </summary>
  Public Accounts As List(Of String)
  ''' <summary>
  ''' Pass list of users who have logged into tClient or tAndroid (weighing upon certain business conditions).
  ''' This user list can then be used for sending Push notifications
  ''' </summary>
  Public Users As List(Of String)


  Public Sub New()
    MyBase.New(MessageType.UpdateMessagingTokens, MessageCategory.Automation, mciMessageVersion)
  End Sub

  Public Sub New(piMessageVersion As Short, pbData() As Byte)
    MyBase.New(MessageType.UpdateMessagingTokens, MessageCategory.Automation, piMessageVersion, mciMessageVersion, pbData)
  End Sub


  Protected Overrides Sub InitMessageData()
    Accounts = New List(Of String)
    Users = New List(Of String)
  End Sub


  ''' <summary>
  ''' Always writes the version 2 layout: the account count and accounts, then the user count and
  ''' users.
  ''' </summary>
  Protected Overrides Function BuildMessageBytes() As Byte()

    Dim laValues As Byte()
    Using loMemoryStream As New MemoryStream
      Using loWriter As New BinaryWriter(loMemoryStream, Encoding.UTF8)

        Write7BitInt(loWriter, Accounts.Count)
        For Each msAccount As String In Accounts
          ' BinaryWriter.Write(String) prefixes each UTF-8 string with its byte length as a 7-bit
          ' encoded integer. A Nothing entry throws.
          loWriter.Write(msAccount)
        Next

        Write7BitInt(loWriter, Users.Count)
        For Each msUser As String In Users
          loWriter.Write(msUser)
        Next

        laValues = loMemoryStream.ToArray
      End Using
    End Using

    BuildMessageBytes = laValues


  End Function

  Protected Overrides Sub ParseMessageBytes(pbData() As Byte)

    Using loMemoryStream As New MemoryStream(pbData)
      Using loBinaryReader As New BinaryReader(loMemoryStream, Encoding.UTF8)

        Dim lnAccountsLoaded As Integer = Read7BitInt(loBinaryReader)
        ' Accounts is replaced rather than appended to.
        Accounts = New List(Of String)
        For lnIndex As Integer = 0 To lnAccountsLoaded - 1
          Accounts.Add(loBinaryReader.ReadString)
        Next

        ' For version 1 data there is no user section, and this method leaves Users unchanged.
        If MessageVersion > 1 Then
          Dim lnUsersLoaded As Integer = Read7BitInt(loBinaryReader)
          Users = New List(Of String)
          For lnIndex As Integer = 0 To lnUsersLoaded - 1
            Users.Add(loBinaryReader.ReadString)
          Next
        End If
      End Using
    End Using
  End Sub

  Protected Overrides Function BuildMessageXML() As String
    Dim lXMLdoc = New XmlDocument
    Dim lXMLNode As XmlNode
    lXMLNode = lXMLdoc.CreateNode(XmlNodeType.Element, Me.MessageType.ToString, "")
    lXMLdoc.AppendChild(lXMLNode)
    For Each lsAccount As String In Accounts
      Dim loNode As XmlNode = lXMLdoc.CreateNode(XmlNodeType.Element, "Account", "")
      lXMLNode.AppendChild(loNode)
      XMLUtil.SaveAttribute(loNode, "AccountID", lsAccount)
    Next
    For Each lsUser As String In Users
      Dim loNode As XmlNode = lXMLdoc.CreateNode(XmlNodeType.Element, "User", "")
      lXMLNode.AppendChild(loNode)
      XMLUtil.SaveAttribute(loNode, "UserID", lsUser)
    Next

    Return lXMLNode.OuterXml
  End Function
End Class
