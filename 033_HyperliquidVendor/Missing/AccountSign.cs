using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Nethereum.Hex.HexConvertors.Extensions;
using Nethereum.Signer;
using Nethereum.Util;

namespace Converters
{
	/// <summary>
	/// Signs exchange actions the way the exchange checks them: the action is packed with MessagePack (keys in insertion
	/// order), followed by the nonce (8 bytes, big-endian) and the vault address (a zero byte when there is none); the
	/// Keccak-256 hash of that is the connection id of an EIP-712 "Agent" message (source "a" on mainnet, "b" on testnet)
	/// under the "Exchange" domain (version 1, chain id 1337, zero verifying contract), signed with the wallet's
	/// secp256k1 key (Nethereum.Signer). The result is the signature object {r, s, v} the exchange reads.
	/// </summary>
	internal static class AccountSign
	{
		public static Dictionary<string, object> SignUserSignedAction(string signingKey, object action, long nonce, string vaultAddress, bool isMainnet = true)
		{
			var digest = AgentDigest(ActionHash(action, nonce, vaultAddress), isMainnet);
			var signature = new EthECKey(signingKey).SignAndCalculateV(digest);
			return new Dictionary<string, object>
			{
				{ "r", signature.R.ToHex(true) },
				{ "s", signature.S.ToHex(true) },
				{ "v", (int)signature.V[0] }
			};
		}

		public static byte[] ActionHash(object action, long nonce, string vaultAddress)
		{
			using var stream = new MemoryStream();
			Pack(stream, action);
			var nonceBytes = BitConverter.GetBytes(nonce);
			if (BitConverter.IsLittleEndian)
				Array.Reverse(nonceBytes);
			stream.Write(nonceBytes);
			if (vaultAddress == null)
				stream.WriteByte(0);
			else
			{
				stream.WriteByte(1);
				stream.Write(vaultAddress.HexToByteArray());
			}
			return Sha3Keccack.Current.CalculateHash(stream.ToArray());
		}

		public static byte[] AgentDigest(byte[] connectionId, bool isMainnet)
		{
			var keccak = Sha3Keccack.Current;
			byte[] Hash(string text) => keccak.CalculateHash(Encoding.UTF8.GetBytes(text));
			byte[] Word(long value)
			{
				var word = new byte[32];
				var bytes = BitConverter.GetBytes(value);
				if (BitConverter.IsLittleEndian)
					Array.Reverse(bytes);
				Array.Copy(bytes, 0, word, 24, 8);
				return word;
			}

			var domainSeparator = keccak.CalculateHash(Hash("EIP712Domain(string name,string version,uint256 chainId,address verifyingContract)")
				.Concat(Hash("Exchange")).Concat(Hash("1")).Concat(Word(1337)).Concat(new byte[32]).ToArray());
			var structHash = keccak.CalculateHash(Hash("Agent(string source,bytes32 connectionId)")
				.Concat(Hash(isMainnet ? "a" : "b")).Concat(connectionId).ToArray());
			return keccak.CalculateHash(new byte[] { 0x19, 0x01 }.Concat(domainSeparator).Concat(structHash).ToArray());
		}

		private static void Pack(Stream s, object value)
		{
			switch (value)
			{
				case null:
					s.WriteByte(0xc0);
					break;
				case bool b:
					s.WriteByte(b ? (byte)0xc3 : (byte)0xc2);
					break;
				case string text:
					var bytes = Encoding.UTF8.GetBytes(text);
					if (bytes.Length < 32) s.WriteByte((byte)(0xa0 | bytes.Length));
					else if (bytes.Length < 256) { s.WriteByte(0xd9); s.WriteByte((byte)bytes.Length); }
					else { s.WriteByte(0xda); WriteBig(s, (ulong)bytes.Length, 2); }
					s.Write(bytes);
					break;
				case int or long or short or byte:
					PackInteger(s, Convert.ToInt64(value));
					break;
				case IDictionary map:
					WriteHeader(s, map.Count, 0x80, 0xde);
					foreach (DictionaryEntry entry in map)
					{
						Pack(s, entry.Key);
						Pack(s, entry.Value);
					}
					break;
				case IEnumerable list:
					var items = list.Cast<object>().ToList();
					WriteHeader(s, items.Count, 0x90, 0xdc);
					foreach (var item in items)
						Pack(s, item);
					break;
				default:
					throw new NotSupportedException("Cannot sign a value of type " + value.GetType().Name);
			}
		}

		private static void PackInteger(Stream s, long v)
		{
			if (v >= 0 && v < 128) s.WriteByte((byte)v);
			else if (v < 0 && v >= -32) s.WriteByte((byte)(sbyte)v);
			else if (v >= 0 && v <= byte.MaxValue) { s.WriteByte(0xcc); s.WriteByte((byte)v); }
			else if (v >= 0 && v <= ushort.MaxValue) { s.WriteByte(0xcd); WriteBig(s, (ulong)v, 2); }
			else if (v >= 0 && v <= uint.MaxValue) { s.WriteByte(0xce); WriteBig(s, (ulong)v, 4); }
			else if (v >= 0) { s.WriteByte(0xcf); WriteBig(s, (ulong)v, 8); }
			else { s.WriteByte(0xd3); WriteBig(s, (ulong)v, 8); }
		}

		private static void WriteHeader(Stream s, int count, byte fix, byte code16)
		{
			if (count < 16) s.WriteByte((byte)(fix | count));
			else { s.WriteByte(code16); WriteBig(s, (ulong)count, 2); }
		}

		private static void WriteBig(Stream s, ulong v, int size)
		{
			for (int i = size - 1; i >= 0; i--)
				s.WriteByte((byte)(v >> (8 * i)));
		}
	}
}
