using System.Text.Json.Serialization;

namespace TDAmeritradeVendor.RestApi;

/// <summary>
/// Structure: response of:
/// https://api.tdameritrade.com/v1/userprincipals?fields=streamerSubscriptionKeys,streamerConnectionInfo
/// (Also known as /oauthap/rest/v1/userprincipals?fields=streamerSubscriptionKeys,streamerConnectionInfo)
/// </summary>
public class UserPrincipal
{
	/// <summary>
	/// The token is stored as plain text, so logging or serializing this object writes the token
	/// out too.
	/// </summary>
	private string _authToken;
	private string _userId;
	private string _userCdDomainId;
	private string _primaryAccountId;
	/// <summary>
	/// These times stay as strings because the reply formats them like "Nov 19, 2014, 3:00:17 AM",
	/// which is not ISO 8601; parsing them is left to the caller.
	/// </summary>
	private string _lastLoginTime;
	private string _tokenExpirationTime;
	private string _loginTime;
	private string _accessLevel;
	private bool _stalePassword;
	/// <summary>
	/// streamerInfo and streamerSubscriptionKeys are only present when the request asks for the
	/// streamerConnectionInfo and streamerSubscriptionKeys fields; when those fields are not
	/// requested, both stay null.
	/// </summary>
	private Streamerinfo _streamerInfo;
	private string _professionalStatus;
	private Quotes _quotes;
	private Streamersubscriptionkeys _streamerSubscriptionKeys;
	/// <summary>
	/// Null when the reply has no "accounts" key, and an empty array when the key is present with
	/// no entries.
	/// </summary>
	private Account[] _accounts;

	/// <summary>
	/// Contains the security token.
	/// </summary>
	[JsonPropertyName("authToken")]
	public string authToken
	{
		get { return this._authToken; }
		set { this._authToken = value; }
	}
	
	/// <summary>
	/// Contains the logged on user's userId.
	/// </summary>
	[JsonPropertyName("userId")]
	public string userId
	{
		get { return this._userId; }
		set { this._userId = value; }
	}

	/// <summary>
	/// Contains the id of the domain. For example “A” is the Retail Domain.
	/// </summary>
	[JsonPropertyName("userCdDomainId")]
	public string userCdDomainId
	{
		get { return this._userCdDomainId; }
		set { this._userCdDomainId = value; }
	}

	/// <summary>
	/// Contains the ‘acctId’ of the primary account.
	/// </summary>
	[JsonPropertyName("primaryAccountId")]
	public string primaryAccountId
	{
		get { return this._primaryAccountId; }
		set { this._primaryAccountId = value; }
	}

	/// <summary>
	/// Provides the last login time. Prepresented as: Nov 19, 2014, 3:00:17 AM
	/// </summary>
	[JsonPropertyName("lastLoginTime")]
	public string lastLoginTime
	{
		get { return this._lastLoginTime; }
		set { this._lastLoginTime = value; }
	}

	/// <summary>
	/// Provides the current token expiration time. Prepresented as: Nov 19, 2014, 3:00:17 AM
	/// </summary>
	[JsonPropertyName("tokenExpirationTime")]
	public string tokenExpirationTime
	{
		get { return this._tokenExpirationTime; }
		set { this._tokenExpirationTime = value; }
	}

	/// <summary>
	/// Provides the current login time, which is to be used to calculate the idle minute time out. Prepresented as: Nov 19, 2014, 3:00:17 AM
	/// </summary>
	[JsonPropertyName("loginTime")]
	public string loginTime
	{
		get { return this._loginTime; }
		set { this._loginTime = value; }
	}

	/// <summary>
	/// Determines what account types a user is allow to log in.
	/// </summary>
	[JsonPropertyName("accessLevel")]
	public string accessLevel
	{
		get { return this._accessLevel; }
		set { this._accessLevel = value; }
	}

	/// <summary>
	/// Determines if the logged on user’s password is stale and needs to be reset.
	/// </summary>
	[JsonPropertyName("stalePassword")]
	public bool stalePassword
	{
		get { return this._stalePassword; }
		set { this._stalePassword = value; }
	}

	/// <summary>
	/// Determines Streaming information.
	/// </summary>
	[JsonPropertyName("streamerInfo")]
	public Streamerinfo streamerInfo
	{
		get { return this._streamerInfo; }
		set { this._streamerInfo = value; }
	}

	[JsonPropertyName("professionalStatus")]
	public string professionalStatus
	{
		get { return this._professionalStatus; }
		set { this._professionalStatus = value; }
	}

	[JsonPropertyName("quotes")]
	public Quotes quotes
	{
		get { return this._quotes; }
		set { this._quotes = value; }
	}

	[JsonPropertyName("streamerSubscriptionKeys")]
	public Streamersubscriptionkeys streamerSubscriptionKeys
	{
		get { return this._streamerSubscriptionKeys; }
		set { this._streamerSubscriptionKeys = value; }
	}

	[JsonPropertyName("accounts")]
	public Account[] accounts
	{
		get { return this._accounts; }
		set { this._accounts = value; }
	}
}
