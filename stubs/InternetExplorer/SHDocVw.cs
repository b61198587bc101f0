// Stand-in for Internet Explorer's SHDocVw interop library. Internet Explorer is a Windows host
// program and is not rebuilt here: this holds only the members jalnorio calls. A browser object
// has no window (HWND 0) and no document until it navigates; then it holds a blank page
// (mshtml.cs) under the address it was given: nothing is fetched from the network.
// ShellWindows lists the browser objects that are open in this process.
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace SHDocVw
{
    public enum tagREADYSTATE
    {
        READYSTATE_UNINITIALIZED = 0,
        READYSTATE_LOADING = 1,
        READYSTATE_LOADED = 2,
        READYSTATE_INTERACTIVE = 3,
        READYSTATE_COMPLETE = 4
    }

    [ProgId("InternetExplorer.Application")]
    public class InternetExplorer
    {
        internal static readonly List<InternetExplorer> Open = new List<InternetExplorer>();
        private readonly Stack<string> history = new Stack<string>();

        public InternetExplorer()
        {
            lock (Open) Open.Add(this);
        }

        public string Name => "Internet Explorer";
        public int HWND { get; set; }
        private object document;
        private bool quit;

        // A browser that has quit is disconnected, as a closed Internet Explorer is.
        public object Document
        {
            get
            {
                if (quit) throw new COMException("The object invoked has disconnected from its clients.", unchecked((int)0x80010108));
                return document;
            }
        }
        public bool Visible { get; set; }
        public bool Busy => false;
        public tagREADYSTATE ReadyState => document == null ? tagREADYSTATE.READYSTATE_UNINITIALIZED : tagREADYSTATE.READYSTATE_COMPLETE;
        public string LocationURL => document == null ? "" : ((mshtml.HTMLDocument)Document).url;

        public void Navigate(string URL, object Flags = null, object TargetFrameName = null, object PostData = null, object Headers = null)
        {
            if (document != null) history.Push(LocationURL);
            document = new mshtml.Page(URL);
        }

        public void GoBack()
        {
            if (history.Count == 0) throw new COMException("Unspecified error", unchecked((int)0x80004005));
            document = new mshtml.Page(history.Pop());
        }

        public void Quit()
        {
            lock (Open) Open.Remove(this);
            quit = true;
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
