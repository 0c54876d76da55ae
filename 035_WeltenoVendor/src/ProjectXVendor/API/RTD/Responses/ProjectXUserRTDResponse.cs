/*
 * Generic envelope for a user data stream message, made of an action value and a payload of type
 * T.
 */
using System;
using System.Reflection;

namespace ProjectXVendor.API.RTD.Responses
{
    [Obfuscation(Exclude = true)]
    class ProjectXUserRTDResponse<T>
    {
        public ProjectXUserRTDResponseAction Action
        {
            get;
            set;
        }

        public T Data
        {
            get;
            set;
        }
    }
}
