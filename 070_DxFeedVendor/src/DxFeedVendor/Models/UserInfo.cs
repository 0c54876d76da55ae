/*
 * JSON record of user details: email, MAC address, first name and last name, under their
 * camel-case keys.
 */
using Newtonsoft.Json;

namespace DxFeedVendor.Models
{
	internal class UserInfo
	{
		private string email;

		private string macAddress;

		private string firstName;

		private string lastName;

		[JsonProperty("email")]
		public string Email
		{
			get
			{
				return email;
			}
			set
			{
				email = value;
			}
		}

		[JsonProperty("macAddress")]
		public string MacAddress
		{
			get
			{
				return macAddress;
			}
			set
			{
				macAddress = value;
			}
		}

		[JsonProperty("firstName")]
		public string FirstName
		{
			get
			{
				return firstName;
			}
			set
			{
				firstName = value;
			}
		}

		[JsonProperty("lastName")]
		public string LastName
		{
			get
			{
				return lastName;
			}
			set
			{
				lastName = value;
			}
		}

		/// <summary>
		/// This is the only constructor, so callers must supply the email. With no parameterless
		/// constructor, Newtonsoft passes the "email" value to this parameter when deserializing.
		/// </summary>
		public UserInfo(string email)
		{
			Email = email;
		}
	}
}
