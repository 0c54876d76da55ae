namespace TradingPlatform.BusinessLayer;

/// <summary>The result of checking a value or a request: its state and, for a refusal, why.</summary>
public class ValidateResult
{
    public ValidateState State { get; set; }
    public string Reason { get; set; }

    public bool IsValid => this.State != ValidateState.Error;

    public static ValidateResult Valid => new() { State = ValidateState.Success };

    public static ValidateResult NotValid(string reason) => new() { State = ValidateState.Error, Reason = reason };

    public override string ToString() => this.Reason == null ? this.State.ToString() : $"{this.State}: {this.Reason}";
}
