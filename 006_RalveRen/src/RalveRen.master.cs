/*
 * Master page that gates every content page using it and fills the shared header. OnInit loads the
 * signed-in operator into Session, sends users whose page has no site-map node to
 * AccessDenied.aspx, and sends users with no operator to login.aspx. Page_Load then shows the
 * operator's company and the assembly version. The two menu handlers copy custom site-map
 * attributes onto menu items and drop top-level items that bind with empty text.
 */
using System;
using System.Web;
using System.Web.Security;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Web.UI.WebControls.WebParts;
using System.Xml.Linq;
using System.Reflection;
using System.Collections.Generic;

namespace RalveRen
{
    public partial class RalveRen : System.Web.UI.MasterPage
    {
        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            // Session can expire while the forms-authentication cookie is still valid, so the
            // operator is reloaded from the database here and not only at login.
            if (this.Page.User.Identity.IsAuthenticated)
            {
                if (Session["Operator"] == null)
                {
                    Session["Operator"] = Operator.GetUser(this.Page.User.Identity.Name);
                }

                // A null CurrentNode means the requested page has no site-map node available for
                // this request, and that is treated as no access.
                if (System.Web.SiteMap.CurrentNode == null)
                    Response.Redirect("~/AccessDenied.aspx");
            }

            // This is also reached when the user is authenticated but GetUser returned null.
            // Response.Redirect ends the request, so Page_Load below can assume Session holds an
            // operator.
            if (Session["Operator"] == null)
            {
                Response.Redirect("~/login.aspx");
            }
        }

        protected void Page_Load(object sender, EventArgs e)
        {
            Operator op = (Operator)Session["Operator"];
            if (op.CompanyID == 0)
                lblCompany.Text = "No Company has been defined. Please Use settings/Company menu.";
            else
                lblCompany.Text = op.CompanyName;

            litVersion.Text = "V " + System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString();

            // IndexOf > 0 requires the token to appear after the first character. For WebKit
            // browsers the control adapters are cleared, so controls such as the Menu render
            // without browser-specific adapters.
            if (Request.UserAgent != null && Request.UserAgent.IndexOf("AppleWebKit") > 0)
            {
                Request.Browser.Adapters.Clear();
            }
        }

        protected void TopMenu_OnDataBound(object sender, EventArgs e)
        {
            // Items are collected first and removed afterwards, because removing from
            // TopMenu.Items while enumerating it would throw.
            List<MenuItem> itemsToRemove = new List<MenuItem>();
            foreach (MenuItem m in TopMenu.Items)
            {
                if (String.IsNullOrEmpty(m.Text))
                    itemsToRemove.Add(m);
            }

            foreach (MenuItem m in itemsToRemove)
            {
                TopMenu.Items.Remove(m);
            }
        }

        protected void TopMenu_MenuItemDataBound(object sender, MenuEventArgs e)
        {
            // DataItem is the bound SiteMapNode. Its indexer reads custom attributes from the
            // site-map entry and returns null when an attribute is absent, which leaves the menu's
            // defaults in place.
            SiteMapNode node = (SiteMapNode)e.Item.DataItem;
            if (node["target"] != null)
                e.Item.Target = node["target"];

            if (node["separatorImageUrl"] != null)
                e.Item.SeparatorImageUrl = node["separatorImageUrl"];
        }

    }
}
