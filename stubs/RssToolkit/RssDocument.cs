// Stand-in for the ASP.NET RSS Toolkit (RssToolkit.Rss.RssDocument: Load, ToDataSet): reads RSS 2.0, RSS 1.0 (RDF) or Atom with System.Xml.
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace RssToolkit.Rss
{
    public class RssChannel
    {
        public string Title, Link, Description, Language, Copyright, PubDate, LastBuildDate, Ttl;
        public List<RssItem> Items = new List<RssItem>();
    }

    public class RssItem
    {
        public string Title, Link, Description, Author, Category, Comments, Guid, PubDate;
    }

    public class RssDocument
    {
        public string Version = "2.0";
        public RssChannel Channel = new RssChannel();

        // Reads the feed the reader is on, whichever of the three formats it is in.
        public static RssDocument Load(XmlReader reader)
        {
            var root = XDocument.Load(reader).Root;
            if (root == null) throw new XmlException("The document has no root element.");
            var doc = new RssDocument();
            var ch = doc.Channel;
            switch (root.Name.LocalName.ToLowerInvariant())
            {
                case "rss":
                case "rdf":
                    var channel = Child(root, "channel");
                    if (channel == null) throw new XmlException("The feed has no channel.");
                    ch.Title = Text(channel, "title");
                    ch.Link = Text(channel, "link");
                    ch.Description = Text(channel, "description");
                    ch.Language = Text(channel, "language");
                    ch.Copyright = Text(channel, "copyright");
                    ch.PubDate = Text(channel, "pubDate");
                    ch.LastBuildDate = Text(channel, "lastBuildDate");
                    ch.Ttl = Text(channel, "ttl");
                    // RSS 2.0 keeps items in the channel, RSS 1.0 beside it.
                    foreach (var e in channel.Elements().Concat(root.Elements()).Where(x => x.Name.LocalName == "item"))
                        ch.Items.Add(new RssItem
                        {
                            Title = Text(e, "title"), Link = Text(e, "link"), Description = Text(e, "description"),
                            Author = Text(e, "author") ?? Text(e, "creator"), Category = Text(e, "category"),
                            Comments = Text(e, "comments"), Guid = Text(e, "guid"), PubDate = Text(e, "pubDate") ?? Text(e, "date")
                        });
                    break;
                case "feed":
                    ch.Title = Text(root, "title");
                    ch.Link = AtomLink(root);
                    ch.Description = Text(root, "subtitle");
                    ch.Copyright = Text(root, "rights");
                    ch.LastBuildDate = Text(root, "updated");
                    foreach (var e in root.Elements().Where(x => x.Name.LocalName == "entry"))
                    {
                        var author = Child(e, "author");
                        ch.Items.Add(new RssItem
                        {
                            Title = Text(e, "title"), Link = AtomLink(e), Description = Text(e, "summary") ?? Text(e, "content"),
                            Author = author != null ? Text(author, "name") : null, Guid = Text(e, "id"),
                            PubDate = Text(e, "published") ?? Text(e, "updated")
                        });
                    }
                    break;
                default:
                    throw new XmlException("Not an RSS, RDF or Atom feed: " + root.Name.LocalName);
            }
            return doc;
        }

        // The feed written as plain RSS 2.0 and read back into a DataSet (tables rss, channel, item).
        public DataSet ToDataSet()
        {
            var ds = new DataSet();
            using (var reader = new StringReader(ToXml()))
                ds.ReadXml(reader);
            return ds;
        }

        private string ToXml()
        {
            var channel = new XElement("channel", Fields(
                "title", Channel.Title, "link", Channel.Link, "description", Channel.Description, "language", Channel.Language,
                "copyright", Channel.Copyright, "pubDate", Channel.PubDate, "lastBuildDate", Channel.LastBuildDate, "ttl", Channel.Ttl));
            foreach (var i in Channel.Items)
                channel.Add(new XElement("item", Fields(
                    "title", i.Title, "link", i.Link, "description", i.Description, "author", i.Author, "category", i.Category,
                    "comments", i.Comments, "guid", i.Guid, "pubDate", i.PubDate)));
            return new XElement("rss", new XAttribute("version", Version), channel).ToString();
        }

        private static IEnumerable<XElement> Fields(params string[] pairs)
        {
            for (int k = 0; k + 1 < pairs.Length; k += 2)
                if (pairs[k + 1] != null) yield return new XElement(pairs[k], pairs[k + 1]);
        }

        private static XElement Child(XElement e, string name)
        {
            return e.Elements().FirstOrDefault(x => x.Name.LocalName == name);
        }

        private static string Text(XElement e, string name)
        {
            var c = Child(e, name);
            return c == null ? null : c.Value;
        }

        private static string AtomLink(XElement e)
        {
            var links = e.Elements().Where(x => x.Name.LocalName == "link").ToList();
            var link = links.FirstOrDefault(x => (string)x.Attribute("rel") == null || (string)x.Attribute("rel") == "alternate") ?? links.FirstOrDefault();
            return link == null ? null : (string)link.Attribute("href") ?? link.Value;
        }
    }
}
