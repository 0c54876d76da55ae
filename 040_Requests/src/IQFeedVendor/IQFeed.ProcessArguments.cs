/*
 * Carries launch options as properties that the CommandLine library maps to named options. Each
 * property only reads or writes its field, and none is required, so unset values stay null or
 * false.
 */
using CommandLine;

namespace IQFeedVendor;

public class IQFeedProcessArguments
{
	private string product;
	private System.Version productVersion;
	private string login;
	private string password;
	/// <summary>
	/// These bool options act as switches, given as the bare option name.
	/// </summary>
	private bool autoconnect;
	private bool saveLoginInfo;
	[Option("product", Required = false)]
	public string Product
	{
		get
		{
			return product;
		}
		set
		{
			product = value;
		}
	}
	/// <summary>
	/// A Version(1, 0) value is written as 1.0 when formatted.
	/// </summary>
	[Option("version", Required = false)]
	public System.Version ProductVersion
	{
		get
		{
			return productVersion;
		}
		set
		{
			productVersion = value;
		}
	}
	[Option("login", Required = false)]
	public string Login
	{
		get
		{
			return login;
		}
		set
		{
			login = value;
		}
	}
	[Option("password", Required = false)]
	public string Password
	{
		get
		{
			return password;
		}
		set
		{
			password = value;
		}
	}
	[Option("autoconnect", Required = false)]
	public bool Autoconnect
	{
		get
		{
			return autoconnect;
		}
		set
		{
			autoconnect = value;
		}
	}
	[Option("savelogininfo", Required = false)]
	public bool Savelogininfo
	{
		get
		{
			return saveLoginInfo;
		}
		set
		{
			saveLoginInfo = value;
		}
	}
}
