/*
 * Creates the chart's managers when it is built, with a TPADataCacheToolManager bound to the
 * chart. It forwards history-load completion to each manager in list order and disposes each one.
 */
using System;
using System.Collections.Generic;
using TradingPlatform.BusinessLayer;
using TradingPlatform.BusinessLayer.Utils;

namespace TradingPlatform.PresentationLayer.Renderers.Chart
{
	public class DataCacheToolsManagers : IDisposable
	{
		private Chart chart;

		public DataCacheToolsManagers(Chart chart)
		{
			this.chart = chart;

			managers.Add(new TPADataCacheToolManager() { chart = chart });
		}

		public List<DataCacheToolManager> managers = new List<DataCacheToolManager>();

		public void OnLoadHistoryFinish()
		{
			foreach (DataCacheToolManager manager in managers)
			{
				try
				{
					// Each failure is logged and the loop goes on, so one manager's exception does
					// not stop the others.
					manager.OnLoadHistoryFinish(chart);
				}
				catch (Exception ex)
				{
					Core.Instance.Loggers.Log(ex, null, LoggingLevel.System);
				}
			}
		}

		public void Dispose()
		{
			foreach (DataCacheToolManager manager in managers)
			{
				manager.Dispose();
			}
		}
	}
}
