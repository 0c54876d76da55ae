/*
 * Wraps a protobuf payload in a ClientMessage envelope by setting, through reflection, the
 * ClientMessage property whose type matches the payload. The table of setters is built once in the
 * static initializer, so each CreateClientMessage call is one dictionary lookup plus one
 * reflective invoke. A payload type with no matching property yields null.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using Google.Protobuf;
using T4Proto.V1.Service;

namespace LorneRix.API.Websocket.Utils;

public static class ValvatixWebsocketMessageHelper
{
    /// <summary>
    /// Keyed by exact property type, so a subclass of a payload type finds no entry; ToDictionary
    /// throws at type initialization if two payload properties share one type.
    /// </summary>
    private static readonly Dictionary<Type, Action<ClientMessage, IMessage>> payloadSetters = typeof(ClientMessage).GetProperties(BindingFlags.Instance | BindingFlags.Public).Where((PropertyInfo property) => typeof(IMessage).IsAssignableFrom(property.PropertyType)).ToDictionary((PropertyInfo property) => property.PropertyType, (PropertyInfo property) => CreateSetter(property.GetSetMethod()));

    private static Action<ClientMessage, IMessage> CreateSetter(MethodInfo setMethod)
    {
        return (ClientMessage clientMessage, IMessage payload) => setMethod?.Invoke(clientMessage, new object[] { payload });
    }

    public static ClientMessage CreateClientMessage(IMessage message)
    {
        if (message == null)
        {
            return null;
        }

        if (payloadSetters.TryGetValue(((object)message).GetType(), out var value))
        {
            ClientMessage clientMessage = new ClientMessage();
            value(clientMessage, message);
            return clientMessage;
        }

        return null;
    }
}
