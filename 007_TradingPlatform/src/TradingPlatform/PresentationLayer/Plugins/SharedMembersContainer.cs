/*
 * Indexes the members of a type and its base types that carry SharedMemberAttribute, keyed by the
 * attribute key. It then reads, writes or invokes them by key through reflection on a given owner
 * object. The constructor scans from the given type up the inheritance chain, so when a derived
 * member and a base member share a key the derived one wins. Properties and methods have separate
 * key spaces. Every accessor logs and swallows exceptions, including unknown keys, and returns
 * null where a value is expected.
 */
using System;
using System.Collections.Generic;
using System.Reflection;
using TradingPlatform.BusinessLayer;

namespace TradingPlatform.PresentationLayer.Plugins;

public class SharedMembersContainer
{
    private readonly Dictionary<string, PropertyInfo> properties;
    private readonly Dictionary<string, MethodInfo> methods;

    public SharedMembersContainer(Type type)
    {
        this.properties = new Dictionary<string, PropertyInfo>();
        this.methods = new Dictionary<string, MethodInfo>();

        try
        {
            // The scan repeats on each BaseType because private members of base classes are not
            // returned by the derived type's GetProperties or GetMethods; the loop ends after
            // System.Object.
            while (type != null)
            {
                var typeProperties = type.GetProperties(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
                foreach (var typeProperty in typeProperties)
                {
                    var customAttributeData = typeProperty.GetCustomAttribute<SharedMemberAttribute>();
                    if (customAttributeData != null)
                    {
                        var key = customAttributeData.Key ?? typeProperty.Name;
                        // The first key found wins: a key already taken by a more derived member,
                        // or by an earlier member of the same type, is skipped without error.
                        if (!this.properties.ContainsKey(key))
                        {
                            this.properties.Add(key, typeProperty);
                        }
                    }
                }

                var typeMethods = type.GetMethods(BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
                foreach (var typeMethod in typeMethods)
                {
                    var methodAttribute = typeMethod.GetCustomAttribute<SharedMemberAttribute>();
                    if (methodAttribute != null)
                    {
                        var key = methodAttribute.Key ?? typeMethod.Name;
                        if (!this.methods.ContainsKey(key))
                        {
                            this.methods.Add(key, typeMethod);
                        }
                    }
                }

                type = type.BaseType;
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex);
        }
    }

    public object GetPropertyValue(object owner, string propertyKey)
    {
        object value = null;
        try
        {
            // An unknown key throws KeyNotFoundException, which is logged; a write-only property
            // or any failure returns null.
            var property = this.properties[propertyKey];
            if (property.CanRead)
            {
                value = property.GetValue(owner);
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, $"{g.qf.냶냥()}{owner}{g.qf.냶냽()}{propertyKey}");
        }

        return value;
    }

    public void SetPropertyValue(object owner, string propertyKey, object value)
    {
        try
        {
            // A null or empty key returns silently, and a read-only property is skipped without
            // logging.
            if (string.IsNullOrEmpty(propertyKey))
            {
                return;
            }

            var property = this.properties[propertyKey];
            if (property.CanWrite)
            {
                property.SetValue(owner, value);
            }
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, $"{g.qf.냶냥()}{owner}{g.qf.냶냽()}{propertyKey}");
        }
    }

    public object InvokeMethod(object owner, string methodKey, params object[] args)
    {
        object value = null;
        try
        {
            // Invoke returns null for a void method, so a null result does not tell a void call
            // apart from a failure.
            value = this.methods[methodKey].Invoke(owner, args);
        }
        catch (Exception ex)
        {
            Core.Instance.Loggers.Log(ex, $"{g.qf.냶냥()}{owner}{g.qf.냶낝()}{methodKey}{g.qf.냶낹()}{(args.Length > 0 ? string.Join(", ", args) : string.Empty)}");
        }

        return value;
    }
}
