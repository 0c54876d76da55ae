Imports T4
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

Namespace T4
Public Class VPT
#Region "Classes"

#End Region
#Region "Members"
    Private mSpec As String ' What was passed to initialize this VPT object with
    Private mIsValid As Boolean 'Was the Specs returned valid or is it missing or bad data; If no valid data then this is a default VPT
    Private mVPT As VPTLimit
#End Region
#Region "Constructor"
    Public Sub New(ByVal psVPT As String, ByVal psMarketID As String, ByVal poMinCabPrice As Price?, ByVal poIncrement As Price)
        Me.mSpec = psVPT
        Try
            Dim loLimitPrice As Price? = poIncrement 'The default value for the limit price
            Dim laVPTParm As String()
            laVPTParm = psVPT.Split(";"c)
            If laVPTParm.Length > 1 Then
                loLimitPrice = Price.FromInvariant(laVPTParm(0))
                If Not loLimitPrice.HasValue Then
                    mIsValid = False
                    Throw New ArgumentException(String.Format("'{0}' is an invalid numerator format. VPT: '{1}' [{2}]", laVPTParm(0), psVPT, psMarketID))
                End If
            End If

            mVPT = New VPTLimit(loLimitPrice.Value)

            'If the first term in the VPT isn't the MinCabPrice (ie: it is 0), then build terms that define 
            'the VPT as less than the min cab price (0)
            If poMinCabPrice.HasValue AndAlso poMinCabPrice.HasValue AndAlso poMinCabPrice < loLimitPrice Then
                mVPT.AddLimit(LimitDir.GreaterThan, New Price(Decimal.Zero), poMinCabPrice.Value)
                mVPT.AddLimit(LimitDir.GreaterThan, poMinCabPrice.Value, loLimitPrice.Value - poMinCabPrice.Value)
                mVPT.AddLimit(LimitDir.GreaterThan, loLimitPrice.Value, loLimitPrice.Value)
            End If

            Dim loPrice As Price?
            For i As Integer = 1 To laVPTParm.Length - 1
                Dim laParm As String()
                laParm = laVPTParm(i).Split("="c)
                If laParm.Length = 2 Then
                    loPrice = Price.FromInvariant(laParm(0).Substring(2))
                    If Not loPrice.HasValue Then
                        mIsValid = False
                        Throw New ArgumentException(String.Format("'{0}' is an invalid price limit format. VPT: '{1}' [{2}]", laParm(0).Substring(2), psVPT, psMarketID))
                    End If
                    loLimitPrice = Price.FromInvariant(laParm(1))
                    If Not loLimitPrice.HasValue Then
                        mIsValid = False
                        Throw New ArgumentException(String.Format("'{0}' is an invalid numerator format. VPT: '{1}' [{2}]", laParm(1), psVPT, psMarketID))
                    End If
                    If laParm(0).ToUpper.StartsWith("P>") = True Then
                        mVPT.AddLimit(LimitDir.GreaterThan, loPrice.Value, loLimitPrice.Value)
                    ElseIf laParm(0).ToUpper.StartsWith("P<") = True Then
                        mVPT.AddLimit(LimitDir.LessThan, loPrice.Value, loLimitPrice.Value)
                    Else
                        mIsValid = False
                        Throw New ArgumentException(String.Format("'{0}' is an invalid condition format. Expected 'P>' or 'P<'. VPT: '{1}' [{2}]", laParm(0), psVPT, psMarketID))
                    End If
                End If
            Next
            mIsValid = True

        Catch ex As Exception
            mIsValid = False
            Trace.WriteLine(String.Format("VPT.New() [{0}] psVPT: '{1}' Error: {2}", psMarketID, psVPT, ex.ToString), "Error")
        End Try
        If Not mIsValid Then
            Trace.WriteLine(String.Format("VPT.New() [{0}] VPT spec was not parsed sucessfully: psVPT: '{1}', stack: {2}", psMarketID, psVPT, Environment.StackTrace), "EMail")
            mVPT = New VPTLimit(New Price(Decimal.One)) 'Default VPT if objec could not be initzed properly
        End If
    End Sub
#End Region
#Region "Properties"
    Public Overrides Function ToString() As String
        Return mSpec
    End Function

    Public ReadOnly Property Spec() As String
        Get
            Return mSpec
        End Get
    End Property
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return mIsValid
        End Get
    End Property

#End Region
#Region "Methods"
    Public Function PriceToIncrements(ByVal price As Price) As Decimal
        Return mVPT.GetIncrements(price)
    End Function

    Public Function IncrementsToPrice(ByVal increments As Decimal) As Price
        Return mVPT.GetPrice(increments)
    End Function

    Public Function GetIncrementForPrice(ByVal price As Price) As Price
        Return mVPT.GetincrementForPrice(price)
    End Function

    Public Function GetIncrementForIncrements(ByVal increments As Decimal) As Price
        Return mVPT.GetIncrementForIncrements(increments)
    End Function

    Public Function IsIncrmentalPrice(ByVal price As Price) As Boolean
        Return mVPT.IsIncrmentalPrice(price)
    End Function

    Public Function AddNums(ByVal price As Price, ByVal increments As Decimal) As Price
        Return IncrementsToPrice(PriceToIncrements(price) + increments)
    End Function
#End Region

    Private Enum LimitDir
        GreaterThan = 0
        LessThan = 1
    End Enum

    Private Class VPTLimit
#Region "Members"
        Private mLeft As VPTLimit = Nothing
        Private mRight As VPTLimit = Nothing
        Private ReadOnly mMinPriceIncrement As Price
        Private mLeftLimit As Price? 'used for picking the left(less than) limit
        Private mRightLimit As Price? 'used for picking the right(more than) limit
        Private mLeftIncrements As Decimal  ' number of VPT increments below this VPT level
        Private mRightIncrements As Decimal  ' number of VPT increments above this VPT level

#End Region
#Region "Constructors"
        Public Sub New(ByVal increment As Price)
            mMinPriceIncrement = increment
            mLeftLimit = Price.MinValue
            mRightLimit = Price.MaxValue
            mLeftIncrements = -Decimal.MaxValue
            mRightIncrements = Decimal.MaxValue
        End Sub
        Private Sub New(ByVal dir As LimitDir, ByVal increment As Price)
            mMinPriceIncrement = increment
            If dir = LimitDir.GreaterThan Then
                mLeftLimit = Nothing
                mRightLimit = Price.MaxValue
                mLeftIncrements = Decimal.One
                mRightIncrements = Decimal.MaxValue
            Else
                mLeftLimit = Price.MinValue
                mRightLimit = Nothing
                mLeftIncrements = -Decimal.MaxValue
                mRightIncrements = Decimal.One
            End If
        End Sub
#End Region
#Region "Methods"

        ''' <summary>
        ''' Add another rule that must be satisfied
        ''' </summary>
        ''' <param name="dir"></param>
        ''' <param name="limit"></param>
        ''' <param name="increment"></param>
        Public Sub AddLimit(ByVal dir As LimitDir, ByVal limit As Price, ByVal increment As Price)
            If dir = LimitDir.GreaterThan Then
                If (mRightLimit = Price.MaxValue) Then
                    mRightLimit = limit
                    mRightIncrements = mRightLimit.GetValueOrDefault() \ mMinPriceIncrement
                    mRight = New VPTLimit(dir, increment)
                ElseIf (limit > mRightLimit) Then
                    mRight.AddLimit(dir, limit - mRightLimit.GetValueOrDefault(), increment)
                Else
                    'insert a new VPT level
                    Dim loTempVPT As VPTLimit
                    loTempVPT = mRight
                    mRight = New VPTLimit(dir, increment)
                    mRight.mRightLimit = mRightLimit - limit
                    mRight.mRightIncrements = mRight.mRightLimit.GetValueOrDefault() \ mRight.mMinPriceIncrement
                    mRightLimit = limit
                    mRightIncrements = mRightLimit.GetValueOrDefault() \ mMinPriceIncrement
                    mRight.mRight = loTempVPT
                End If
            Else
                If (mLeftLimit = Price.MinValue) Then
                    mLeftLimit = limit
                    mLeftIncrements = mLeftLimit.GetValueOrDefault() \ mMinPriceIncrement
                    mLeft = New VPTLimit(dir, increment)
                ElseIf (limit < mLeftLimit) Then
                    mLeft.AddLimit(dir, limit - mLeftLimit.GetValueOrDefault(), increment)
                Else
                    'insert a new VPT level
                    Dim loTempVPT As VPTLimit
                    loTempVPT = mLeft
                    mLeft = New VPTLimit(dir, increment)
                    mLeft.mLeftLimit = mLeftLimit - limit
                    mLeft.mLeftIncrements = mLeft.mLeftLimit.GetValueOrDefault() \ mLeft.mMinPriceIncrement
                    mLeftLimit = limit
                    mLeftIncrements = mLeftLimit.GetValueOrDefault() \ mMinPriceIncrement
                    mLeft.mLeft = loTempVPT
                End If
            End If
        End Sub

        Public Function GetIncrements(ByVal price As Price) As Decimal
            If mRight IsNot Nothing AndAlso (price > mRightLimit) Then
                Return mRightIncrements + mRight.GetIncrements(price - mRightLimit.GetValueOrDefault())
            End If
            If mLeft IsNot Nothing AndAlso (price < mLeftLimit) Then
                Return mLeftIncrements + mLeft.GetIncrements(price - mLeftLimit.GetValueOrDefault())
            End If
            Return price \ mMinPriceIncrement
        End Function

        Public Function GetPrice(ByVal increments As Decimal) As Price
            If mRight IsNot Nothing AndAlso increments > mRightIncrements Then
                Return mRightLimit.GetValueOrDefault() + mRight.GetPrice(increments - mRightIncrements)
            End If
            If mLeft IsNot Nothing AndAlso increments < mLeftIncrements Then
                Return mLeftLimit.GetValueOrDefault() + mLeft.GetPrice(increments - mLeftIncrements)
            End If
            Return mMinPriceIncrement * increments
        End Function

        Public Function GetincrementForPrice(ByVal price As Price) As Price
            If mRight IsNot Nothing AndAlso (price > mRightLimit) Then
                Return mRight.GetincrementForPrice(price - mRightLimit.GetValueOrDefault())
            End If
            If mLeft IsNot Nothing AndAlso (price < mLeftLimit) Then
                Return mLeft.GetincrementForPrice(price - mLeftLimit.GetValueOrDefault())
            End If
            Return mMinPriceIncrement
        End Function

        Public Function GetIncrementForIncrements(ByVal increments As Decimal) As Price
            If mRight IsNot Nothing AndAlso increments > mRightIncrements Then
                Return mRight.GetIncrementForIncrements(increments - mRightIncrements)
            End If
            If mLeft IsNot Nothing AndAlso increments < mLeftIncrements Then
                Return mLeft.GetIncrementForIncrements(increments - mLeftIncrements)
            End If
            Return mMinPriceIncrement
        End Function

        Public Function IsIncrmentalPrice(ByVal price As Price) As Boolean
            If mRight IsNot Nothing AndAlso (price > mRightLimit) Then
                Return mRight.IsIncrmentalPrice(price - mRightLimit.GetValueOrDefault())
            End If
            If mLeft IsNot Nothing AndAlso (price < mLeftLimit) Then
                Return mLeft.IsIncrmentalPrice(price - mLeftLimit.GetValueOrDefault())
            End If
            If mMinPriceIncrement = 0L Then
                Return False
            Else
                Return (price Mod mMinPriceIncrement) = Decimal.Zero
            End If
        End Function
#End Region
    End Class
#Region "Operators"
    Public Shared Function IsDifferent(ByVal poLeft As VPT, ByVal poRight As VPT) As Boolean
        If poLeft Is Nothing AndAlso poRight Is Nothing Then
            Return False
        ElseIf poLeft Is Nothing Then
            Return True
        ElseIf poRight Is Nothing Then
            Return True
        Else
            Return (poLeft.Spec <> poRight.Spec)
        End If
    End Function
#End Region
End Class
End Namespace
