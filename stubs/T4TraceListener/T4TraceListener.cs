// Stand-in for T4.TraceListener.T4TraceListener (outside assembly T4TraceListener.47): a trace
// listener built from the config's initializeData, taken as the path of the file it writes to.
using System.Diagnostics;

namespace T4.TraceListener
{
    public class T4TraceListener : TextWriterTraceListener
    {
        public T4TraceListener(string initializeData) : base(initializeData)
        {
        }
    }
}
