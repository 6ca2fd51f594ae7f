/*
 * Renders one Bootstrap dropdown entry as an li holding a link. Href stays "#" when the name-only
 * or empty constructor is used, and ToHtml is virtual so submenus can supply their own markup.
 */
using System.Text;

namespace ZenmeTo.Bootstrap
{
    public class DropDownItem
    {
        public string Name { get; set; }
        public string Href { get; set; } = "#";

        public DropDownItem(string name, string href)
        {
            Name = name;
            Href = href;
        }
        public DropDownItem(string name)
        {
            Name = name;
        }
        public DropDownItem()
        {
        }

        public virtual string ToHtml()
        {
            StringBuilder ret = new StringBuilder();
            ret.AppendLine("<li class='dropdown-item p-0'>");
            ret.AppendLine("<a href='" + Href + "' class='text-white w-100'>" + Name + "</a>");
            ret.AppendLine("</li>");
            return ret.ToString();
        }
    }
}
