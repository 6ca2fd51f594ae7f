// Stands in for the SDK's HomeSeer.Jui views (Page, AbstractView, SettingsCollection, EPageType): plug-in pages read from and written to JSON (Newtonsoft) and shown as a plain HTML form.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web;
using HomeSeer.Jui.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace HomeSeer.Jui.Types
{
    /// <summary>What a page is for. The numbers are the ones the server stores with a registered page.</summary>
    [Serializable]
    public enum EPageType
    {
        Settings = 0,
        DeviceConfig = 1
    }

    /// <summary>Kinds of view a page can hold.</summary>
    [Serializable]
    public enum EViewType
    {
        Label = 0,
        Input = 1,
        TextArea = 2,
        Toggle = 3,
        SelectList = 4,
        Group = 5
    }
}

namespace HomeSeer.Jui.Views
{
    /// <summary>One element of a page: a label, an input, a toggle, a select list or a group of views.</summary>
    [Serializable]
    public abstract class AbstractView
    {
        private static readonly Regex AllowedId = new Regex("^[A-Za-z0-9_-]+$");

        public string Id { get; set; } = "";
        public string Name { get; set; } = "";
        public EViewType Type { get; set; }
        public string Value { get; set; } = "";
        public List<string> Options { get; set; } = new List<string>();
        public List<AbstractView> Views { get; set; } = new List<AbstractView>();

        /// <summary>True when the id holds anything but letters, digits, '_' and '-', which the HTML form can't use as an element id.</summary>
        public bool IdContainsNonAllowedCharacters()
        {
            return string.IsNullOrEmpty(Id) || !AllowedId.IsMatch(Id);
        }

        internal abstract AbstractView Copy();

        internal JObject ToJson()
        {
            var o = new JObject
            {
                ["id"] = Id,
                ["name"] = Name,
                ["type"] = (int)Type,
                ["value"] = Value
            };
            if (Options.Count > 0) o["options"] = new JArray(Options);
            if (Views.Count > 0) o["views"] = new JArray(Views.Select(v => v.ToJson()));
            return o;
        }

        internal static AbstractView FromJson(JObject o)
        {
            var view = new View
            {
                Id = (string)o["id"] ?? "",
                Name = (string)o["name"] ?? "",
                Type = (EViewType)((int?)o["type"] ?? 0),
                Value = o["value"]?.Type == JTokenType.Null ? "" : o["value"]?.ToString() ?? ""
            };
            if (o["options"] is JArray opts) view.Options = opts.Select(t => t.ToString()).ToList();
            if (o["views"] is JArray views) view.Views = views.OfType<JObject>().Select(FromJson).ToList();
            return view;
        }

        internal void AppendHtml(StringBuilder sb, string pageId, int indent)
        {
            var pad = new string(' ', indent * 2);
            var id = HttpUtility.HtmlAttributeEncode(Id);
            var name = HttpUtility.HtmlEncode(Name);
            var value = Value ?? "";
            var attrs = $"id='{id}' name='{id}' class='jui-view form-control' data-page='{HttpUtility.HtmlAttributeEncode(pageId)}'";
            switch (Type)
            {
                case EViewType.Label:
                    sb.AppendLine($"{pad}<div class='jui-view jui-label' id='{id}'><strong>{name}</strong> {HttpUtility.HtmlEncode(value)}</div>");
                    break;
                case EViewType.Input:
                    sb.AppendLine($"{pad}<div class='form-group'><label for='{id}'>{name}</label><input type='text' {attrs} value='{HttpUtility.HtmlAttributeEncode(value)}'></div>");
                    break;
                case EViewType.TextArea:
                    sb.AppendLine($"{pad}<div class='form-group'><label for='{id}'>{name}</label><textarea {attrs}>{HttpUtility.HtmlEncode(value)}</textarea></div>");
                    break;
                case EViewType.Toggle:
                    var on = value.Equals("true", StringComparison.OrdinalIgnoreCase) || value == "1";
                    sb.AppendLine($"{pad}<div class='form-check'><input type='checkbox' id='{id}' name='{id}' class='jui-view form-check-input' data-page='{HttpUtility.HtmlAttributeEncode(pageId)}'{(on ? " checked" : "")}><label class='form-check-label' for='{id}'>{name}</label></div>");
                    break;
                case EViewType.SelectList:
                    sb.AppendLine($"{pad}<div class='form-group'><label for='{id}'>{name}</label><select {attrs}>");
                    for (var i = 0; i < Options.Count; i++)
                    {
                        var selected = value == i.ToString() ? " selected" : "";
                        sb.AppendLine($"{pad}  <option value='{i}'{selected}>{HttpUtility.HtmlEncode(Options[i])}</option>");
                    }
                    sb.AppendLine($"{pad}</select></div>");
                    break;
                case EViewType.Group:
                    sb.AppendLine($"{pad}<fieldset class='jui-view jui-group' id='{id}'><legend>{name}</legend>");
                    foreach (var v in Views) v.AppendHtml(sb, pageId, indent + 1);
                    sb.AppendLine($"{pad}</fieldset>");
                    break;
            }
        }

        internal AbstractView Find(string id)
        {
            if (Id == id) return this;
            foreach (var v in Views)
            {
                var found = v.Find(id);
                if (found != null) return found;
            }
            return null;
        }

        [Serializable]
        private sealed class View : AbstractView
        {
            internal override AbstractView Copy()
            {
                var c = (View)MemberwiseClone();
                c.Options = Options.ToList();
                c.Views = Views.Select(v => v.Copy()).ToList();
                return c;
            }
        }
    }

    /// <summary>A page of views: a plug-in's settings page or a device's config page.</summary>
    [Serializable]
    public class Page
    {
        public string Id { get; set; } = "";
        public string Name { get; set; } = "";
        public EPageType Type { get; set; }
        public List<AbstractView> Views { get; set; } = new List<AbstractView>();

        public AbstractView GetViewById(string id)
        {
            foreach (var v in Views)
            {
                var found = v.Find(id);
                if (found != null) return found;
            }
            throw new KeyNotFoundException($"No view with id {id} on page {Id}");
        }

        /// <summary>Adds a copy of <paramref name="view"/> holding <paramref name="value"/>: the change to send back to the plug-in.</summary>
        public void AddViewDelta(AbstractView view, string value)
        {
            if (view == null) throw new ArgumentNullException(nameof(view));
            var delta = view.Copy();
            delta.Value = value ?? "";
            Views.RemoveAll(v => v.Id == delta.Id);
            Views.Add(delta);
        }

        public string ToJsonString()
        {
            return ToJson().ToString(Formatting.None);
        }

        public static Page FromJsonString(string json)
        {
            if (string.IsNullOrWhiteSpace(json)) throw new ArgumentException("The page JSON is empty");
            return FromJson(JObject.Parse(json));
        }

        public string ToHtml(int indent = 0)
        {
            var sb = new StringBuilder();
            var pad = new string(' ', indent * 2);
            var id = HttpUtility.HtmlAttributeEncode(Id);
            sb.AppendLine($"{pad}<div class='jui-page' id='{id}'>");
            if (!string.IsNullOrEmpty(Name)) sb.AppendLine($"{pad}  <h4>{HttpUtility.HtmlEncode(Name)}</h4>");
            sb.AppendLine($"{pad}  <form class='jui-form' data-page='{id}' onsubmit='return false;'>");
            foreach (var v in Views) v.AppendHtml(sb, Id, indent + 2);
            sb.AppendLine($"{pad}  </form>");
            sb.AppendLine($"{pad}</div>");
            return sb.ToString();
        }

        internal JObject ToJson()
        {
            return new JObject
            {
                ["id"] = Id,
                ["name"] = Name,
                ["type"] = (int)Type,
                ["views"] = new JArray(Views.Select(v => v.ToJson()))
            };
        }

        internal static Page FromJson(JObject o)
        {
            var page = new Page
            {
                Id = (string)o["id"] ?? "",
                Name = (string)o["name"] ?? "",
                Type = (EPageType)((int?)o["type"] ?? 0)
            };
            if (o["views"] is JArray views) page.Views = views.OfType<JObject>().Select(AbstractView.FromJson).ToList();
            return page;
        }

        /// <summary>Makes empty pages of each type.</summary>
        public static class Factory
        {
            public static Page CreateSettingPage(string id, string name)
            {
                return new Page { Id = id, Name = name, Type = EPageType.Settings };
            }

            public static Page CreateDeviceConfigPage(string id, string name)
            {
                return new Page { Id = id, Name = name, Type = EPageType.DeviceConfig };
            }
        }
    }

    /// <summary>A plug-in's settings pages, kept in order and found by page id.</summary>
    [Serializable]
    public class SettingsCollection : IEnumerable<Page>
    {
        private readonly List<Page> _pages = new List<Page>();

        public Page this[string pageId] => _pages.First(p => p.Id == pageId);

        public void Add(Page page)
        {
            if (page == null) throw new ArgumentNullException(nameof(page));
            if (ContainsPageId(page.Id)) throw new ArgumentException($"A page with id {page.Id} is already in the collection");
            _pages.Add(page);
        }

        public bool ContainsPageId(string pageId)
        {
            return _pages.Any(p => p.Id == pageId);
        }

        public string ToJsonString()
        {
            return new JObject { ["pages"] = new JArray(_pages.Select(p => p.ToJson())) }.ToString(Formatting.None);
        }

        public static SettingsCollection FromJsonString(string json)
        {
            var sc = new SettingsCollection();
            if (string.IsNullOrWhiteSpace(json)) return sc;
            var o = JObject.Parse(json);
            if (o["pages"] is JArray pages)
            {
                foreach (var p in pages.OfType<JObject>()) sc.Add(Page.FromJson(p));
            }
            return sc;
        }

        /// <summary>All pages as one HTML form, one section per page.</summary>
        public string ToHtml()
        {
            var sb = new StringBuilder();
            foreach (var p in _pages) sb.Append(p.ToHtml(1));
            return sb.ToString();
        }

        public IEnumerator<Page> GetEnumerator() => _pages.GetEnumerator();
        IEnumerator IEnumerable.GetEnumerator() => GetEnumerator();
    }
}
