// Stand-in for Internet Explorer's MSHTML interop library (namespace mshtml): the document,
// element and collection interfaces jalnorio declares, with only the members it calls. One page
// class and one element class implement them all; a page that SHDocVw.InternetExplorer navigates
// to is blank (html, head, an empty body), as nothing is fetched here.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Text;

namespace mshtml
{
    public interface IHTMLElementCollection : IEnumerable
    {
        int length { get; }
        [IndexerName("item")]
        object this[object name, object index = null] { get; }
    }

    public interface IHTMLElement
    {
        string tagName { get; }
        string id { get; set; }
        string className { get; set; }
        string title { get; set; }
        string innerHTML { get; set; }
        string innerText { get; set; }
        string outerHTML { get; }
        string outerText { get; }
        IHTMLElement parentElement { get; }
        int sourceIndex { get; }
        object onclick { get; set; }
        object all { get; }
        void click();
        bool FireEvent(string bstrEventName, object pvarEventObject = null);
        IHTMLElementCollection getElementsByTagName(string v);
        // input, anchor, select, option, image, form, table parts
        string value { get; set; }
        string name { get; set; }
        bool @checked { get; set; }
        bool selected { get; set; }
        string type { get; set; }
        string alt { get; set; }
        string src { get; set; }
        string href { get; set; }
        string text { get; set; }
        void submit();
    }

    public interface IHTMLInputElement : IHTMLElement { }
    public interface IHTMLAnchorElement : IHTMLElement { }
    public interface IHTMLTableSection : IHTMLElement { }
    public interface IHTMLTableRow : IHTMLElement { }
    public interface IHTMLTableCell : IHTMLElement { }
    public interface HTMLInputElement : IHTMLInputElement { }
    public interface HTMLAnchorElement : IHTMLAnchorElement { }
    public interface HTMLSelectElement : IHTMLElement { }
    public interface HTMLOptionElement : IHTMLElement { }
    public interface HTMLButtonElement : IHTMLElement { }
    public interface HTMLFormElement : IHTMLElement { }
    public interface HTMLDivElement : IHTMLElement { }
    public interface HTMLSpanElement : IHTMLElement { }
    public interface HTMLLabelElement : IHTMLElement { }
    public interface HTMLHeadElement : IHTMLElement { }
    public interface HTMLLinkElement : IHTMLElement { }
    public interface HTMLBody : IHTMLElement { }
    public interface HTMLImg : IHTMLElement { }
    public interface HTMLTable : IHTMLElement { }
    public interface HTMLTableElement : IHTMLElement { }
    public interface HTMLTableRow : IHTMLTableRow { }
    public interface HTMLTableCell : IHTMLTableCell { }

    public interface HTMLDocument
    {
        string url { get; set; }
        string title { get; set; }
        IHTMLElement body { get; }
        IHTMLElementCollection all { get; }
        IHTMLElementCollection links { get; }
        IHTMLElementCollection forms { get; }
        IHTMLElementCollection getElementsByTagName(string v);
        IHTMLElementCollection getElementsByName(string v);
        IHTMLElement getElementById(string v);
    }

    /// <summary>The elements a lookup found, in document order.</summary>
    public class ElementCollection : IHTMLElementCollection
    {
        private readonly List<Element> items;

        internal ElementCollection(IEnumerable<Element> items) { this.items = items.ToList(); }

        public int length => items.Count;

        // item(n) is the n-th element; item("x") the first whose id or name is x.
        public object this[object name, object index = null]
        {
            get
            {
                // Matching by id or name gives only the first match and ignores index here; MSHTML
                // gives a collection of all matches when more than one element has that id or
                // name, and index then picks one of them.
                if (name is string s && !int.TryParse(s, out _)) return items.FirstOrDefault(e => e.id == s || e.name == s);
                int i = Convert.ToInt32(name);
                return i >= 0 && i < items.Count ? items[i] : null;
            }
        }

        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    /// <summary>One element of a page: a tag, its attributes and its children.</summary>
    public class Element : HTMLInputElement, HTMLAnchorElement, HTMLSelectElement,
        HTMLOptionElement, HTMLButtonElement, HTMLFormElement, HTMLDivElement, HTMLSpanElement, HTMLLabelElement,
        HTMLHeadElement, HTMLLinkElement, HTMLBody, HTMLImg, HTMLTable, HTMLTableElement, HTMLTableRow,
        HTMLTableCell, IHTMLTableSection
    {
        internal readonly Page Page;
        internal readonly List<Element> Children = new List<Element>();
        private readonly Dictionary<string, string> attributes = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        private string text0 = "";

        internal Element(Page page, string tag, Element parent)
        {
            Page = page;
            tagName = tag.ToUpperInvariant();
            Parent = parent;
            parent?.Children.Add(this);
        }

        internal Element Parent { get; }

        internal IEnumerable<Element> Descendants()
        {
            foreach (var c in Children)
            {
                yield return c;
                foreach (var d in c.Descendants()) yield return d;
            }
        }

        private string Attr(string n) => attributes.TryGetValue(n, out var v) ? v : "";
        private void Attr(string n, string v) => attributes[n] = v ?? "";

        public string tagName { get; }
        public string id { get => Attr("id"); set => Attr("id", value); }
        public string className { get => Attr("class"); set => Attr("class", value); }
        public string title { get => Attr("title"); set => Attr("title", value); }
        public string name { get => Attr("name"); set => Attr("name", value); }
        public string value { get => Attr("value"); set => Attr("value", value); }
        public string type { get => Attr("type"); set => Attr("type", value); }
        public string alt { get => Attr("alt"); set => Attr("alt", value); }
        public string src { get => Attr("src"); set => Attr("src", value); }
        public string href { get => Attr("href"); set => Attr("href", value); }
        public bool @checked { get; set; }
        public bool selected { get; set; }
        public object onclick { get; set; }

        public string innerText
        {
            get => text0 + string.Concat(Children.Select(c => c.innerText));
            set { Children.Clear(); text0 = value ?? ""; }
        }

        public string text { get => innerText; set => innerText = value; }
        public string outerText => innerText;

        public string innerHTML
        {
            get => System.Net.WebUtility.HtmlEncode(text0) + string.Concat(Children.Select(c => c.outerHTML));
            // The value is kept as text, not parsed into elements, so reading innerHTML back gives
            // it HTML-encoded; MSHTML parses the markup into child elements.
            set { Children.Clear(); text0 = value ?? ""; }
        }

        public string outerHTML
        {
            get
            {
                var sb = new StringBuilder("<" + tagName);
                foreach (var a in attributes)
                {
                    // IE writes a value bare when it holds no space or quote (name=UserName)
                    var v = System.Net.WebUtility.HtmlEncode(a.Value);
                    sb.Append(" " + a.Key + "=" + (v == "" || v.IndexOfAny(new[] { ' ', '&', '>' }) >= 0 ? "\"" + v + "\"" : v));
                }
                return sb.Append(">" + innerHTML + "</" + tagName + ">").ToString();
            }
        }

        public IHTMLElement parentElement => Parent;
        public int sourceIndex => Page.Everything().IndexOf(this);
        public object all => new ElementCollection(Descendants());
        /// <summary>
        /// getElementsByTagName("*") finds nothing here, since no tag name is "*"; MSHTML returns
        /// every element for it.
        /// </summary>
        public IHTMLElementCollection getElementsByTagName(string v) => new ElementCollection(Descendants().Where(e => e.tagName == v.ToUpperInvariant()));

        // A page has no script or network behind it: a click changes nothing.
        public void click() { }

        /// <summary>
        /// No handler runs and the answer is always true; MSHTML dispatches the event to the
        /// element's handlers and returns false when one cancels it.
        /// </summary>
        public bool FireEvent(string bstrEventName, object pvarEventObject = null) => true;
        /// <summary>
        /// Nothing is sent or navigated here; in MSHTML submit sends the form's fields to its
        /// action URL.
        /// </summary>
        public void submit() { }
    }

    /// <summary>A page: the document object of a browser that navigated somewhere.</summary>
    public class Page : HTMLDocument
    {
        private readonly Element root;

        public Page(string url)
        {
            this.url = url ?? "";
            root = new Element(this, "html", null);
            new Element(this, "head", root);
            body = new Element(this, "body", root);
        }

        internal List<Element> Everything() => new[] { root }.Concat(root.Descendants()).ToList();

        public string url { get; set; }
        public string title { get; set; } = "";
        public IHTMLElement body { get; }
        public IHTMLElementCollection all => new ElementCollection(Everything());
        public IHTMLElementCollection links => new ElementCollection(Everything().Where(e => e.tagName == "A" && e.href != ""));
        public IHTMLElementCollection forms => new ElementCollection(Everything().Where(e => e.tagName == "FORM"));
        /// <summary>
        /// As in Element, "*" matches nothing here, while MSHTML returns all elements.
        /// </summary>
        public IHTMLElementCollection getElementsByTagName(string v) => new ElementCollection(Everything().Where(e => e.tagName == v.ToUpperInvariant()));
        public IHTMLElementCollection getElementsByName(string v) => new ElementCollection(Everything().Where(e => e.name == v));
        public IHTMLElement getElementById(string v) => Everything().FirstOrDefault(e => e.id == v);
    }
}
