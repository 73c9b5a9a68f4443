/*
 * Shows when the page was rendered, using the server's local clock.
 */
using System;

public partial class DefaultPage : System.Web.UI.Page
{
    protected void Page_Load(object sender, EventArgs e)
    {
        Message.Text = "Rendered at " + DateTime.Now;
    }
}
