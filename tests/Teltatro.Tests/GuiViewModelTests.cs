/*
 * Drives the window, tree and panel view models along paths that need no WPF type, plus the image
 * and settings helpers. MainWindowVm is built after the global logged-in worker is set, and that
 * worker's roles decide which branches its network tree holds. From there the tests select tree
 * nodes to open panels, call panel initialization and add commands, and switch language from the
 * English ini file. The first class shares the "SqlServer" collection with the pool tests, so they
 * run one after another against the same database. The helper class needs no database and stands
 * outside the collection.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Windows.Input;
using Teltatro.Globals;
using Teltatro.Gui.Helpers;
using Teltatro.Gui.Helpers.Settings;
using Teltatro.Gui.ViewModel.Content.Menue;
using Teltatro.Gui.ViewModel.FormControls.Panels;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Gui.ViewModel.Windows;
using Teltatro.Lingu.Lingu;
using Teltatro.Shared;
using Xunit;

namespace Teltatro.Tests
{
    /// <summary>
    /// The program's view models on the paths that meet no WPF type (Mono has none).
    /// </summary>
    [Collection("SqlServer")]
    public class GuiViewModelTests
    {
        public GuiViewModelTests(SqlServerFixture db) { }

        /// <summary>
        /// Every role defaults to true, so a caller turns roles off to drop their branches from the
        /// tree.
        /// </summary>
        static MainWindowVm Main(bool admin = true, bool mobile = true, bool selling = true, bool finance = true)
        {
            // The global worker is set before the view model is built, because the tree built from
            // it follows these roles.
            GDeclare.GWorkerLogined = new CWorker { RoleAdmin = admin, RoleMobile = mobile, RoleSelling = selling, RoleFinance = finance };
            return new MainWindowVm();
        }

        /// <summary>
        /// The network tree is expected to hold exactly one top node; Single throws on none or
        /// several.
        /// </summary>
        static NodeVm Root(MainWindowVm main) => main.WorkManagement.WorkTreeContent.NetworkAvailable.Nodes.Single();

        /// <summary>
        /// Renders a subtree as TypeName(child,child) by recursion, e.g. a root holding an admin
        /// node that holds a workers node gives "NodeMainVm(NodeAdminVm(NodeWorkersVm()))".
        /// </summary>
        static string Shape(NodeVm n) => n.GetType().Name + "(" + string.Join(",", n.ChildNodes.Items.Select(Shape)) + ")";

        /// <summary>
        /// Yields the node first, then each child's subtree in order, so every node of the tree
        /// appears once.
        /// </summary>
        static IEnumerable<NodeVm> All(NodeVm n) => new[] { n }.Concat(n.ChildNodes.Items.SelectMany(All));

        /// <summary>
        /// Panels list different item types, so ListItems and each item's Id are read by
        /// reflection; every Id is cast to int.
        /// </summary>
        static List<int> Ids(object panel) => ((IEnumerable)panel.GetType().GetProperty("ListItems").GetValue(panel)).Cast<object>()
            .Select(i => (int)i.GetType().GetProperty("Id").GetValue(i)).ToList();

        [Fact]
        public void TreeHoldsTheBranchesOfTheWorkersRolesAndRefreshRebuildsIt()
        {
            // With the mobile and finance roles off, only the admin and trade branches are built,
            // in the order the expected string gives.
            var main = Main(mobile: false, finance: false);
            var root = (NodeMainVm)Root(main);
            Assert.Equal("NodeMainVm(NodeAdminVm(NodeWorkersVm()),NodeTradeVm(NodeArticlesVm(),NodeProductsVm(),NodeSellingsVm()))", Shape(root));

            // The global worker is swapped for one holding only the finance role; the refresh
            // command rebuilds the tree from it, and the root is read from main again for the
            // check.
            GDeclare.GWorkerLogined = new CWorker { RoleFinance = true };
            root.RefreshTreeCommand.Execute(null);
            Assert.Equal("NodeMainVm(NodeFinanceVm(NodeSolarStaffVm()))", Shape(Root(main)));
        }

        [Fact]
        public void SelectingANodeOpensItsPanelWithItsData()
        {
            // A user row is inserted first so the users panel has a known row to list.
            int user = SqlServerFixture.Insert("tblUsers", "Login,Name,Enable", "ivan", "Ivan", true);
            var main = Main();
            // Setting IsSelected on the users node makes the work area show a users panel loaded
            // from the database.
            All(Root(main)).OfType<NodeUsersVm>().Single().IsSelected = true;
            var users = Assert.IsType<WorkPanelUsersVm>(main.WorkManagement.WorkPanelContent);
            Assert.Contains(users.ListItems, u => u.Id == user && u.Login == "ivan");

            // Selecting another node replaces the panel in the work area.
            All(Root(main)).OfType<NodeNewsVm>().Single().IsSelected = true;
            Assert.NotNull(Assert.IsType<WorkPanelNewsVm>(main.WorkManagement.WorkPanelContent).ListItems);
        }

        [Theory]
        [InlineData(typeof(WorkPanelNewsVm))]
        [InlineData(typeof(WorkPanelCatalogsVm))]
        [InlineData(typeof(WorkPanelArticlesVm))]
        [InlineData(typeof(WorkPanelProductsVm))]
        [InlineData(typeof(WorkPanelSellingsVm))]
        [InlineData(typeof(WorkPanelSolarStaffVm))]
        [InlineData(typeof(WorkPanelUsersVm))]
        [InlineData(typeof(WorkPanelWorkersVm))]
        public void ReselectingANodeReloadsItsKeptPanelInTheView(Type type)
        {
            // Each panel type is built straight on the window's work management, then initialized
            // again as a reselected node would do. It must report ListItems and then SelectedItem,
            // in that order, so a view bound to the kept panel shows the new list.
            var panel = (WorkPanelVm)Activator.CreateInstance(type, Main().WorkManagement);
            var changed = new List<string>();
            panel.PropertyChanged += (s, e) => changed.Add(e.PropertyName);
            panel.ViewContentInitialize(null);
            Assert.Equal(new[] { "ListItems", "SelectedItem" }, changed);
        }

        [Theory]
        [InlineData(typeof(WorkPanelWorkersVm), "WorkerAddCommand")]
        [InlineData(typeof(WorkPanelNewsVm), "ItemAddCommand")]
        [InlineData(typeof(WorkPanelCatalogsVm), "ItemAddCommand")]
        [InlineData(typeof(WorkPanelArticlesVm), "ItemAddCommand")]
        [InlineData(typeof(WorkPanelProductsVm), "ItemAddCommand")]
        public void AddStoresARowThatThePanelListsThen(Type type, string command)
        {
            var panel = (WorkPanelVm)Activator.CreateInstance(type, Main().WorkManagement);
            panel.ViewContentInitialize(null);
            // Ids before and after the add command: exactly one id must be new and larger than
            // every old one, or than 0 on an empty list. With ids 3 and 5, an add giving 3, 5 and
            // 6 passes, since 6 is above 5.
            var before = Ids(panel);
            ((ICommand)type.GetProperty(command).GetValue(panel)).Execute(null);
            var added = Ids(panel).Except(before).ToList();
            Assert.Single(added);
            Assert.True(added[0] > before.DefaultIfEmpty(0).Max());
        }

        [Fact]
        public void LanguageSwitchGivesTheMenuTextsOfTheLanguageFile()
        {
            // Climbs from the test output folder until it reaches the folder that holds the
            // solution file.
            var root = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(root, "Teltatro.sln")))
                root = Path.GetDirectoryName(root);
            var file = Path.Combine(root, "001_TeltatroGuiViewModel/src/Language/en-GB/language.en.ini");
            var ini = new Dictionary<string, Dictionary<string, string>>();
            Dictionary<string, string> section = null;
            // Reads the ini by hand: a bracketed line opens a section named by its text, and any
            // other non-blank line is split at its first '=' into key and value.
            foreach (var line in File.ReadAllLines(file).Select(l => l.Trim()).Where(l => l.Length > 0))
                if (line.StartsWith("["))
                    ini[line.Trim('[', ']')] = section = new Dictionary<string, string>();
                else
                    section[line.Substring(0, line.IndexOf('='))] = line.Substring(line.IndexOf('=') + 1);

            var main = Main();
            var english = new LinguLanguage("en-GB", "English");
            // The test expects null from loading the language stream and from switching to that
            // language.
            using (var stream = File.OpenRead(file))
                Assert.Null(Lingu.Lingu.Lingu.FromStream(english, "language.en", stream, false));
            Assert.Null(Lingu.Lingu.Lingu.ChangeLanguage(english, false));

            // Sections are named by the full type name of a content class, and a key matches the
            // property named by its upper-case form, here menuExtras to MENUEXTRAS.
            Assert.Equal(ini[typeof(MainMenuContent).FullName]["menuExtras"], main.MainMenu.ContentSupplier.MainMenuContent.MENUEXTRAS);
            var context = Root(main).ContentSupplier.TreeMenuContext;
            var texts = ini[typeof(TreeMenuContext).FullName];
            // All six keys of the tree context section must match their properties, so each text
            // in that section is checked.
            Assert.Equal(6, texts.Count);
            foreach (var text in texts)
                Assert.Equal(text.Value, typeof(TreeMenuContext).GetProperty(text.Key.ToUpperInvariant()).GetValue(context));
        }
    }

    /// <summary>
    /// Helper classes that run without the database.
    /// </summary>
    public class GuiHelperTests
    {
        [Fact]
        public void CImaging_RecompressesScalesAndLeavesNonImagesAlone()
        {
            byte[] jpeg;
            using (var bmp = new Bitmap(200, 100))
            using (var ms = new MemoryStream())
            {
                // The fixed seed makes the noise repeatable. Red is random while green runs 0 to
                // 199 with x and blue 0 to 198 as y times 2, all inside 0 to 255. The noise makes
                // the JPEG large enough for recompression to shrink it.
                var random = new Random(1);
                for (int x = 0; x < 200; x++)
                    for (int y = 0; y < 100; y++)
                        bmp.SetPixel(x, y, Color.FromArgb(random.Next(256), x, y * 2));
                bmp.Save(ms, ImageFormat.Jpeg);
                jpeg = ms.ToArray();
            }

            // The recompressed bytes must be fewer but still decode as a 200 by 100 JPEG.
            var low = CImaging.CompressByImageAlg(jpeg, 10);
            Assert.True(low.Length < jpeg.Length);
            using (var image = Image.FromStream(new MemoryStream(low)))
                Assert.Equal((200, 100, ImageFormat.Jpeg.Guid), (image.Width, image.Height, image.RawFormat.Guid));
            // Resizing with 2 halves the width: 200 becomes 100.
            using (var image = Image.FromStream(new MemoryStream(CImaging.CreateImageNewSize(jpeg, 2))))
                Assert.Equal(100, image.Width);

            // Bytes that are no image come back unchanged from both helpers.
            var noImage = new byte[] { 1, 2, 3, 4 };
            Assert.Equal(noImage, CImaging.CompressByImageAlg(noImage, 10));
            Assert.Equal(noImage, CImaging.CreateImageNewSize(noImage, 2));
        }

        [Fact]
        public void CAppSettings_SavedLanguageIsReadBackAndRuRuWhenNoneSaved()
        {
            // A new folder named by a GUID keeps the file apart; it does not exist yet, so the
            // first Read sees no saved settings and gives ru-RU.
            var file = Path.Combine(Path.GetTempPath(), "teltatro-" + Guid.NewGuid().ToString("N"), "settings.ini");
            try
            {
                var fresh = new CAppSettings(file).Read();
                Assert.Equal(("ru-RU", "Русский"), (fresh.LanguageCode, fresh.LanguageNotation));
                new CAppSettings(file) { LanguageCode = "en-GB", LanguageNotation = "English" }.Save();
                var read = new CAppSettings(file).Read();
                Assert.Equal(("en-GB", "English"), (read.LanguageCode, read.LanguageNotation));
            }
            finally
            {
                // Deleting the whole folder removes the file that Save wrote.
                Directory.Delete(Path.GetDirectoryName(file), true);
            }
        }
    }
}
