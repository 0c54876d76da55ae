/*
 * TaiPanClientSettings holds the login user ID and password, plus a flag for whether expired
 * future contracts are displayed. The setters are private, so the values stay fixed after
 * construction.
 */
namespace TaiPanVendor.Settings;

public class TaiPanClientSettings
{
  public string UserID { get; private set; }
  public string Password { get; private set; }
  public bool DisplayExpiredFutureContracts { get; private set; }

  public TaiPanClientSettings(string userId, string password, bool displayExpiredFutureContracts)
  {
    this.UserID = userId;
    this.Password = password;
    this.DisplayExpiredFutureContracts = displayExpiredFutureContracts;
  }
}
