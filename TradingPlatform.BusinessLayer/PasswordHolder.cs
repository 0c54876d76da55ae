namespace TradingPlatform.BusinessLayer;

/// <summary>A secret typed by the user, whether it is kept between sessions, and the text shown where it is empty.</summary>
public partial class PasswordHolder
{
    public string Password { get; set; }
    public bool IsSavePassword { get; set; }
    public string DefaultPassword { get; set; }

    public PasswordHolder(string password, bool isSavePassword = true, string defaultPassword = null)
    {
        this.Password = password;
        this.IsSavePassword = isSavePassword;
        this.DefaultPassword = defaultPassword;
    }

    public override bool Equals(object obj) => obj is PasswordHolder other && other.Password == this.Password && other.IsSavePassword == this.IsSavePassword;
    public override int GetHashCode() => HashCode.Combine(this.Password, this.IsSavePassword);

    public override string ToString() => new string('*', this.Password?.Length ?? 0);
}
