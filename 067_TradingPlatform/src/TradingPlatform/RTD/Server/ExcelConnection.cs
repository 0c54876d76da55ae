/*
 * Serves one socket client. It decodes protobuf messages from the stream and keeps the client's
 * topics by topic id. Every outgoing message is pushed into outgoingBuffer, which serializes and
 * sends it. Table cell topics share one TableSubscription per data provider id; other topics are
 * also indexed by the platform connection name in their connect message, so they can be rebuilt
 * when that connection comes back. Disconnected is raised on a socket disconnect message or when
 * the stream reports Disconnected. Dispose stops both buffers, detaches every handler, and
 * disposes all topics and subscriptions.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ProtoBuf;
using AlvoTo.Modules.ServerStream;
using AlvoTo.Modules.ServerStream.PacketSeparators;
using TradingPlatform.BusinessLayer;
using TradingPlatform.RTD.Internal;
using TradingPlatform.RTD.Protocol;

namespace TradingPlatform.RTD.Server;

/// <summary>
/// Connection between Mitano and Excel for one socket
/// </summary>
internal sealed class ExcelConnection : IDisposable
{
	private DateTime lastMsgFromExcelTime;

	private readonly IStream stream;

	private readonly ConcurrentDictionary<int, RtdTopic> topics;

	/// <summary>
	/// Maps a platform connection name to the topics that named it, each paired with its connect
	/// message for later re-creation.
	/// </summary>
	private readonly ConcurrentDictionary<string, Dictionary<int, TopicConnectInfo>> topicsByConnection;

	private readonly RtdMessageBuffer incomingBuffer;

	private readonly RtdMessageBuffer outgoingBuffer;

	private readonly System.Threading.Timer heartBeatTimer;

	private ConcurrentDictionary<string, IRTDTableDataProvider> dataProviders;

	private readonly ConcurrentDictionary<string, TableSubscription> tableSubscriptions;

	public event Action<ExcelConnection> Disconnected;

	public DateTime LastMsgFromExcelTime
	{
		get
		{
			return lastMsgFromExcelTime;
		}
		private set
		{
			lastMsgFromExcelTime = value;
		}
	}

	public ExcelConnection(IStream stream, ConcurrentDictionary<string, IRTDTableDataProvider> dataProviders)
	{
		topics = new ConcurrentDictionary<int, RtdTopic>();
		tableSubscriptions = new ConcurrentDictionary<string, TableSubscription>();
		topicsByConnection = new ConcurrentDictionary<string, Dictionary<int, TopicConnectInfo>>();
		Core.Instance.Connections.ConnectionStateChanged += OnConnectionStateChanged;
		incomingBuffer = new RtdMessageBuffer(ProcessIncomingMessage);
		incomingBuffer.Start();
		outgoingBuffer = new RtdMessageBuffer(SendMessageToExcel);
		outgoingBuffer.Start();
		this.stream = stream;
		this.stream.DataReceived += OnDataReceived;
		this.stream.StateChanged += OnStreamStateChanged;
		LastMsgFromExcelTime = Core.Instance.TimeUtils.DateTimeUtcNow;
		// A due time of zero queues the first heartbeat at once, then one every 30 seconds.
		heartBeatTimer = new System.Threading.Timer(OnHeartBeatTimer, null, TimeSpan.Zero, TimeSpan.FromSeconds(30.0));
		this.dataProviders = dataProviders;
	}

	public void Dispose()
	{
		incomingBuffer.Stop();
		outgoingBuffer.Stop();
		stream.Disconnect();
		stream.DataReceived -= OnDataReceived;
		stream.StateChanged -= OnStreamStateChanged;
		Core.Instance.Connections.ConnectionStateChanged -= OnConnectionStateChanged;
		topicsByConnection.Clear();
		foreach (RtdTopic item in topics.Values)
		{
			item.Dispose();
		}
		topics.Clear();
		foreach (TableSubscription item2 in tableSubscriptions.Values)
		{
			item2.Dispose();
		}
		tableSubscriptions.Clear();
		heartBeatTimer.Dispose();
		dataProviders = null;
	}

	private void OnDataReceived(object sender, StreamEventArgs e)
	{
		try
		{
			using MemoryStream memoryStream = new MemoryStream(e.Data.Skip(4).ToArray());
			RtdMessageBase message = Serializer.Deserialize<RtdMessageBase>(memoryStream);
			if (message == null)
			{
				return;
			}
			ProcessIncomingMessage(message);
		}
		catch (Exception ex)
		{
			Core.Instance.Loggers.Log(ex);
		}
	}

	private void ProcessIncomingMessage(RtdMessageBase message)
	{
		LastMsgFromExcelTime = Core.Instance.TimeUtils.DateTimeUtcNow;
		if (message is RtdMessageDataConnect connectMsg)
		{
			try
			{
				// A repeated connect for the same topic id replaces the topic, disposing the old
				// one first so it stops sending.
				if (topics.TryGetValue(connectMsg.TopicId, out var topic))
				{
					topic.Dispose();
				}
				topics[connectMsg.TopicId] = topic = RtdTopic.Create(connectMsg, EnqueueOutgoing, dataProviders);
				if (topic is TableCellTopic tableTopic)
				{
					// The first cell for a provider creates the shared subscription; later cells
					// for the same provider join it.
					if (!tableSubscriptions.TryGetValue(tableTopic.DataProviderId, out var subscription))
					{
						subscription = new TableSubscription(dataProviders[tableTopic.DataProviderId]);
					}
					tableSubscriptions[tableTopic.DataProviderId] = subscription;
					subscription.AddCell(connectMsg.TopicId, tableTopic);
				}
				else
				{
					string kind = connectMsg.Strings.ElementAtOrDefault(0);
					// The platform connection name is at index 4 when the first string is
					// RtdProviders.낖.냎, at 7 when it is RtdProviders.낖.낭, and at 3 otherwise. A
					// missing or empty name skips indexing.
					string connectionName = connectMsg.Strings.ElementAtOrDefault(kind == RtdProviders.낖.냎 ? 4 : kind == RtdProviders.낖.낭 ? 7 : 3);
					if (!string.IsNullOrEmpty(connectionName))
					{
						if (!topicsByConnection.TryGetValue(connectionName, out var connectionTopics))
						{
							topicsByConnection[connectionName] = (connectionTopics = new Dictionary<int, TopicConnectInfo>());
						}
						connectionTopics[connectMsg.TopicId] = new TopicConnectInfo(connectMsg);
					}
				}
			}
			catch (ArgumentException ex)
			{
				// An ArgumentException in the connect handling is sent back as a string update for
				// that topic id, so the client sees the message in place of a value.
				RtdMessageDataUpdate<string> errorMsg = new RtdMessageDataUpdate<string>();
				errorMsg.TopicId = connectMsg.TopicId;
				errorMsg.Data = ex.Message;
				EnqueueOutgoing(errorMsg);
			}
		}
		else if (message is RtdMessageDataDisconnect disconnectMsg)
		{
			// A disconnect for an unknown topic id does nothing.
			if (!topics.TryGetValue(disconnectMsg.TopicId, out var topic))
			{
				return;
			}
			if (topic is TableCellTopic tableTopic && tableSubscriptions.TryGetValue(tableTopic.DataProviderId, out var subscription))
			{
				subscription.RemoveCell(disconnectMsg.TopicId);
				// The subscription entry is dropped once its last cell leaves.
				if (subscription.CellsCount == 0)
				{
					tableSubscriptions.TryRemove(tableTopic.DataProviderId, out subscription);
				}
			}
			topic.Dispose();
			topics.TryRemove(disconnectMsg.TopicId, out topic);
			foreach (KeyValuePair<string, Dictionary<int, TopicConnectInfo>> item in topicsByConnection)
			{
				if (item.Value.ContainsKey(disconnectMsg.TopicId))
				{
					item.Value.Remove(disconnectMsg.TopicId);
				}
			}
			// Keys returns a snapshot, so emptied names can be removed while looping.
			foreach (string item2 in topicsByConnection.Keys)
			{
				if (topicsByConnection[item2].Count == 0)
				{
					topicsByConnection.TryRemove(item2, out var _);
				}
			}
		}
		else if (message is RtdMessageSocketDisconnect)
		{
			Disconnected?.Invoke(this);
		}
	}

	private void SendMessageToExcel(RtdMessageBase message)
	{
		try
		{
			using MemoryStream memoryStream = new MemoryStream();
			Serializer.Serialize(memoryStream, message);
			byte[] arr = memoryStream.ToArray();
			// An empty serialization is logged with the message type name and not sent.
			if (arr == null || arr.Length == 0)
			{
				Core.Instance.Loggers.Log(message.GetType().Name + RtdStrings.EmptySerializedMessage());
				return;
			}
			byte[] data = ProtobufPacketSeparator.AddDataLengthToHeader(arr);
			stream.SendData(data);
		}
		catch (Exception ex)
		{
			Core.Instance.Loggers.Log(ex);
		}
	}

	internal void RemoveDataProvider(string dataProviderId)
	{
		// Removes and disposes this connection's table subscription for the provider; an id with
		// no subscription here is ignored.
		if (tableSubscriptions.TryRemove(dataProviderId, out var subscription))
		{
			subscription.Dispose();
		}
	}

	private void EnqueueOutgoing(RtdMessageBase message)
	{
		outgoingBuffer.Push(message);
	}

	private void OnHeartBeatTimer(object state)
	{
		EnqueueOutgoing(new RtdMessageSocketHeartBeat());
	}

	private void OnStreamStateChanged(object sender, StreamEventArgs e)
	{
		if (e.StreamState == StreamState.Disconnected)
		{
			Disconnected?.Invoke(this);
		}
	}

	private void OnConnectionStateChanged(object sender, ConnectionStateChangedEventArgs e)
	{
		if (!(sender is Connection connection))
		{
			return;
		}
		// When a named platform connection reaches Connected, each still-open topic registered
		// under that name is disposed and re-created from its stored connect message, so its
		// symbol lookup runs again. For example, topic 5, connected under name A, is rebuilt when
		// A reconnects.
		if (topicsByConnection.TryGetValue(connection.Name, out var value) && connection.State == ConnectionState.Connected)
		{
			foreach (KeyValuePair<int, TopicConnectInfo> item in value)
			{
				if (topics.TryGetValue(item.Key, out var value2))
				{
					value2?.Dispose();
					topics[item.Key] = RtdTopic.Create(item.Value.ConnectDataMsg, EnqueueOutgoing, dataProviders);
				}
			}
		}
	}
}
