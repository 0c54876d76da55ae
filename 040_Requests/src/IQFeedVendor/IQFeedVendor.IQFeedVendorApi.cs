/*
 * Starts or attaches to a feed client process and waits for it to report success by reading window
 * captions. Start first looks for a running process by name and accepts it as is. Otherwise it
 * launches one with arguments built from IQFeedProcessArguments and polls GetStatusText, which
 * finds a window by title and reads a child caption through GetWindowCaption. Stop kills only a
 * process this class launched. IQFeedValueSet separately holds four optional numbers.
 */
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using CommandLine;
using IQFeedVendor.IQFeedApi;
using TradingPlatform.BusinessLayer;

namespace IQFeedVendor
{
	internal class IQFeedProcessManager
	{
		private const string ProcessName = "iqconnect";

		/// <summary>
		/// This field is static, so all instances share it. It is set only on launch, which keeps
		/// Stop from killing a process that was already running.
		/// </summary>
		private static Process startedProcess;

		private Process iqFeedProcess;

		private const int WM_GETTEXT = 13;

		private const int WM_GETTEXTLENGTH = 14;

		public bool ProcessIQFeedIsActive => iqFeedProcess != null && !iqFeedProcess.HasExited;

		[DllImport("user32.dll", EntryPoint = "SendMessage", CharSet = CharSet.Auto)]
		public static extern bool SendMessage(nint p0, uint p1, int p2, StringBuilder p3);

		[DllImport("user32.dll", EntryPoint = "SendMessage", CharSet = CharSet.Auto)]
		public static extern nint SendMessage(int p0, int p1, int p2, int p3);

		[DllImport("user32.dll", EntryPoint = "FindWindow", CharSet = CharSet.Auto)]
		public static extern nint FindWindow(string p0, string p1);

		[DllImport("user32.dll", EntryPoint = "RegisterWindowMessage", CharSet = CharSet.Auto)]
		public static extern int RegisterWindowMessage(string p0);

		[DllImport("user32.dll", EntryPoint = "GetWindow", CharSet = CharSet.Auto)]
		public static extern nint GetWindow(nint p0, GetWindow_Cmd p1);

		public bool Start(string login, string password, CancellationToken cancellationToken)
		{
			iqFeedProcess = Process.GetProcessesByName(a.g.낿()).FirstOrDefault();
			if (iqFeedProcess == null)
			{
				IQ_Config config = new IQ_Config();
				string arguments = CommandLine.Parser.Default.FormatCommandLine(new IQFeedProcessArguments
				{
					Product = config.ProductID,
					ProductVersion = new System.Version(1, 0),
					Login = login,
					Password = password
				});
				startedProcess = (iqFeedProcess = Process.Start(a.g.낒(), arguments));
				if (!ProcessIQFeedIsActive)
				{
					return false;
				}
				// Polls for up to 30 seconds; cancellation or timeout returns false.
				System.TimeSpan timeout = System.TimeSpan.FromSeconds(30.0);
				Stopwatch stopwatch = new Stopwatch();
				stopwatch.Start();
				while (true)
				{
					if (cancellationToken.IsCancellationRequested)
					{
						return false;
					}
					if (stopwatch.Elapsed > timeout)
					{
						stopwatch.Stop();
						return false;
					}
					string status = GetStatusText();
					if (string.IsNullOrEmpty(status))
					{
						// Only an empty status waits 50 ms; the two exact matches below retry at
						// once.
						Thread.Sleep(50);
						continue;
					}
					if (status == a.g.낭())
					{
						continue;
					}
					if (status == a.g.넌())
					{
						continue;
					}
					// A status containing either text means failure; any other non-empty status
					// means success.
					if (status.Contains(a.g.냶()))
					{
						return false;
					}
					if (status.Contains(a.g.냎()))
					{
						return false;
					}
					return true;
				}
			}
			// A process found by name counts as started without its status being checked.
			return true;
		}

		public void Stop()
		{
			try
			{
				if (startedProcess != null)
				{
					startedProcess.Kill();
					// Waits up to 30,000 ms for exit; any exception here is logged, not thrown.
					startedProcess.WaitForExit((int)System.TimeSpan.FromSeconds(30.0).TotalMilliseconds);
				}
			}
			catch (System.Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
		}

		private string GetStatusText()
		{
			try
			{
				nint windowHandle = FindWindow(null, a.g.낰());
				if (windowHandle == System.IntPtr.Zero)
				{
					return a.g.낣();
				}
				nint window = GetWindow(windowHandle, GetWindow_Cmd.GW_CHILD);
				RegisterWindowMessage(a.g.냯());
				// previous trails window by one step, so at i = 12 the caption read is that of the
				// twelfth child counted from GW_CHILD. An empty caption there yields the fallback
				// string.
				for (var i = 1; i <= 50; i++)
				{
					nint previous = window;
					window = GetWindow(window, GetWindow_Cmd.GW_HWNDNEXT);
					var windowCaption = this.GetWindowCaption(previous);
					if (i == 12 && !string.IsNullOrEmpty(windowCaption))
					{
						return windowCaption;
					}
				}
			}
			catch (System.Exception ex)
			{
				Core.Instance.Loggers.Log(ex);
			}
			return a.g.낣();
		}

		private string GetWindowCaption(nint window)
		{
			var stringBuilder = new StringBuilder();
			// WM_GETTEXTLENGTH gives the length without the terminating null, so a 9-character
			// caption gets a buffer of 10; length 0 returns an empty string.
			int length = SendMessage((int)window, WM_GETTEXTLENGTH, 0, 0).ToInt32();
			if (length > 0)
			{
				stringBuilder = new StringBuilder(length + 1);
				_ = SendMessage(window, 13u, stringBuilder.Capacity, stringBuilder);
			}
			return stringBuilder.ToString();
		}
	}
	internal sealed class IQFeedValueSet
	{
		public 냯낦 Source;

		/// <summary>
		/// Each value is null when not set.
		/// </summary>
		public System.Nullable<double> FirstValue;

		public System.Nullable<double> SecondValue;

		public System.Nullable<double> ThirdValue;

		public System.Nullable<double> FourthValue;
	}
}
