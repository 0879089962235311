/*
 * Tests the Connector dialog on its own, without MainForm. Each test gets a new Connector that is
 * shown in the constructor and disposed afterwards, because xUnit creates one class instance per
 * test. Fill types into the named controls. Each test then checks either whether Connect is
 * enabled or, after a click, what ConnectionStringBuilder holds. Controls are looked up through
 * the Find helper imported from ProgramTests, so the tests depend on the control names.
 */
using System;
using System.Windows.Forms;
using SqlMgmt.Common;
using Xunit;
using static Sql2Excel.ProgramTests;

namespace Sql2Excel
{
    /// <summary>
    /// The Connector's rules: when Connect is enabled, and what a click on it puts into the builder.
    /// </summary>
    public class ConnectorTests : IDisposable
    {
        private Connector connector = new Connector();

        public ConnectorTests()
        {
            connector.Show();
        }

        public void Dispose()
        {
            connector.Dispose();
        }

        private void Fill(string server, bool sqlAuthentication, string login, string password)
        {
            Find<TextBox>(connector, "txtServer").Text = server;
            // Only the chosen radio button of the pair is set. Login and password are filled even
            // under Windows authentication, so tests can check that they are dropped.
            Find<RadioButton>(connector, sqlAuthentication ? "optSQL" : "optNT").Checked = true;
            Find<TextBox>(connector, "txtLogin").Text = login;
            Find<TextBox>(connector, "txtPwd").Text = password;
        }

        [Fact]
        public void ConnectNeedsAServerAndUnderSqlAuthenticationALogin()
        {
            // Connect starts disabled on the empty form. It is enabled by a server under Windows
            // authentication, disabled again under SQL authentication with no login, and enabled
            // once the login is "sa" even with an empty password. Clearing the server disables it.
            Button connect = Find<Button>(connector, "btnConnect");
            Assert.False(connect.Enabled);
            Fill("srv", false, "", "");
            Assert.True(connect.Enabled);
            Fill("srv", true, "", "");
            Assert.False(connect.Enabled);
            Fill("srv", true, "sa", "");
            Assert.True(connect.Enabled);
            Fill("", true, "sa", "");
            Assert.False(connect.Enabled);
        }

        [Theory]
        [InlineData("(Local)", "(local)")]
        [InlineData(@"srv01\dev", @"SRV01\DEV")]
        public void ServerNameIsLowerCaseForThisMachineElseUpperCase(string typed, string expected)
        {
            // The two cases show both casings: "(Local)" becomes "(local)", while @"srv01\dev"
            // becomes @"SRV01\DEV".
            Fill(typed, false, "", "");
            Find<Button>(connector, "btnConnect").PerformClick();
            Assert.Equal(expected, connector.ConnectionStringBuilder.DataSource);
        }

        [Theory]
        [InlineData(true, "sa", "pw")]
        [InlineData(false, "", "")]
        public void LoginAndPasswordGoIntoTheBuilderOnlyUnderSqlAuthentication(bool sqlAuthentication, string login, string password)
        {
            // The form always gets "sa" and "pw". In the Windows-authentication case, login and
            // password are expected empty and IntegratedSecurity true.
            Fill("srv", sqlAuthentication, "sa", "pw");
            Find<Button>(connector, "btnConnect").PerformClick();
            Assert.Equal(!sqlAuthentication, connector.ConnectionStringBuilder.IntegratedSecurity);
            Assert.Equal(login, connector.ConnectionStringBuilder.UserID);
            Assert.Equal(password, connector.ConnectionStringBuilder.Password);
        }
    }
}
