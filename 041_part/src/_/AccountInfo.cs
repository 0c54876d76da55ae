using Newtonsoft.Json;

// ReSharper disable once IdentifierTypo
namespace 낰;

/// <summary>
/// 계좌 정보
/// </summary>
internal class AccountInfo
{
    private string symbol;
    private double marginBalance;
    private double marginPosition;
    private double marginFrozen;
    private double marginAvailable;
    private double marginReal;
    private int leverage;
    private double marginUnreal;
    private double? riskRate;
    private double? marginStatic;

    /// <summary>
    /// 심볼
    /// </summary>
    [JsonProperty("symbol")]
    public string Symbol
    {
        set => symbol = value;
        get => symbol;
    }

    /// <summary>
    /// 통화 코드
    /// Denomination
    /// </summary>
    public virtual string Currency => Symbol;

    /// <summary>
    /// 마진 잔액
    /// </summary>
    [JsonProperty("margin_balance")]
    public double MarginBalance
    {
        set => marginBalance = value;
        get => marginBalance;
    }

    /// <summary>
    /// 보유 포지션 증거금
    /// </summary>
    [JsonProperty("margin_position")]
    public double MarginPosition
    {
        set => marginPosition = value;
        get => marginPosition;
    }

    /// <summary>
    /// 미체결 주문에 묶인 증거금
    /// </summary>
    [JsonProperty("margin_frozen")]
    public double MarginFrozen
    {
        set => marginFrozen = value;
        get => marginFrozen;
    }

    /// <summary>
    /// 사용 가능 증거금
    /// </summary>
    [JsonProperty("margin_available")]
    public double MarginAvailable
    {
        set => marginAvailable = value;
        get => marginAvailable;
    }

    /// <summary>
    /// 실현 손익
    /// </summary>
    [JsonProperty("profit_real")]
    public double MarginReal
    {
        set => marginReal = value;
        get => marginReal;
    }

    /// <summary>
    /// 레버리지 배율
    /// </summary>
    [JsonProperty("lever_rate")]
    public int Leverage
    {
        set => leverage = value;
        get => leverage;
    }

    /// <summary>
    /// 미실현 손익
    /// </summary>
    [JsonProperty("profit_unreal")]
    public double MarginUnreal
    {
        set => marginUnreal = value;
        get => marginUnreal;
    }

    /// <summary>
    /// 위험 비율
    /// </summary>
    [JsonProperty("risk_rate")]
    public double? RiskRate
    {
        set => riskRate = value;
        get => riskRate;
    }

    /// <summary>
    /// 정적 증거금
    /// </summary>
    [JsonProperty("margin_static")]
    public double? MarginStatic
    {
        set => marginStatic = value;
        get => marginStatic;
    }
}
