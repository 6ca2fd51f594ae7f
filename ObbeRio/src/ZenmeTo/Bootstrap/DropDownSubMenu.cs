/*
 * Renders a nested dropdown as a toggle link labelled with Name, followed by a ul holding each
 * MenuItems entry's HTML. Entries may themselves be DropDownSubMenu, so ToHtml recurses through
 * any depth, and an empty MenuItems yields an empty ul.
 */
using System.Collections.Generic;
using System.Text;

namespace ZenmeTo.Bootstrap
{
    public class DropDownSubMenu:DropDownItem
    {
        public List<DropDownItem> MenuItems { get; set; } = new List<DropDownItem>();

        public DropDownSubMenu(string name):base(name)
        {
        }
        public DropDownSubMenu()
        {
        }

        public override string ToHtml()
        {
            StringBuilder ret = new StringBuilder();
            ret.AppendLine("<li class='dropdown-item dropdown-submenu p-0'>");
            ret.AppendLine("<a href='#' data-toggle='dropdown' class='dropdown-toggle text-white w-100'>" + Name + "</a>");
            ret.AppendLine("<ul class='dropdown-menu ml-2 rounded-0 primary-color border-0 z-depth-1'>");
            foreach(var item in MenuItems)
            {
                ret.AppendLine(item.ToHtml());
            }
            ret.AppendLine("</ul>");
            ret.AppendLine("</li>");
            return ret.ToString();
        }
    }
}
