/*
 * Carries either a decoded SoldeZaData message or an exception; each internal constructor sets
 * one, so the other stays null.
 */
using System;
using SoldeZa.API.Models;

namespace SoldeZa.API
{
    public class SoldeZaEventArgs : EventArgs
    {
        public SoldeZaData Data { get; }
        
        public Exception Exception { get; }

        internal SoldeZaEventArgs(SoldeZaData data)
        {
            Data = data;
        }

        internal SoldeZaEventArgs(Exception ex)
        {
            Exception = ex;
        }
    }
}
