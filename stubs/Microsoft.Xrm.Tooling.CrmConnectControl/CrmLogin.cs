// Stand-in for the CRM login dialog (CrmLogin) of the Dynamics CRM tooling: a window that asks for the
// server address, connects the given CrmConnectionManager and raises ConnectionToCrmCompleted.
using System;
using System.Windows;
using System.Windows.Controls;

namespace Microsoft.Xrm.Tooling.CrmConnectControl
{
    public class CrmLogin : Window
    {
        public CrmLogin(CrmConnectionManager connectionManager)
        {
            CrmConnectionMgr = connectionManager;
            Title = "Sign in to CRM";
            SizeToContent = SizeToContent.WidthAndHeight;
            var server = new TextBox { MinWidth = 300, Margin = new Thickness(8), Text = connectionManager.ServerAddress ?? "" };
            var signIn = new Button { Content = "Sign in", Margin = new Thickness(8), IsDefault = true };
            signIn.Click += (s, e) =>
            {
                CrmConnectionMgr.ServerAddress = server.Text;
                CrmConnectionMgr.ConnectToServerCheck();
                ConnectionToCrmCompleted?.Invoke(this, EventArgs.Empty);
            };
            var panel = new StackPanel();
            panel.Children.Add(new TextBlock { Text = "Server address", Margin = new Thickness(8, 8, 8, 0) });
            panel.Children.Add(server);
            panel.Children.Add(signIn);
            Content = panel;
        }

        public CrmConnectionManager CrmConnectionMgr { get; }

        public event EventHandler ConnectionToCrmCompleted;
    }
}
