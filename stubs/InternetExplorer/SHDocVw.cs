// Stand-in for Internet Explorer's SHDocVw interop library. Internet Explorer is a Windows host
// program and is not rebuilt here: this holds only the members jalnorio calls. A browser object
// has no window (HWND 0) and no document until a caller gives it one; ShellWindows lists the
// browser objects that are open in this process.
using System.Collections;
using System.Collections.Generic;

namespace SHDocVw
{
    public class InternetExplorer
    {
        internal static readonly List<InternetExplorer> Open = new List<InternetExplorer>();

        public InternetExplorer()
        {
            lock (Open) Open.Add(this);
        }

        public string Name => "Internet Explorer";
        public int HWND { get; set; }
        public object Document { get; set; }

        public void Quit()
        {
            lock (Open) Open.Remove(this);
        }
    }

    public class ShellWindows : IEnumerable
    {
        public IEnumerator GetEnumerator()
        {
            lock (InternetExplorer.Open) return InternetExplorer.Open.ToArray().GetEnumerator();
        }
    }
}
