/*
 * Runs the database pool classes against the SQL Server of the shared fixture: each pool adds,
 * lists, reads by id, updates and deletes its rows, and several read joined rows of other tables.
 * The pools reach the database through the global Constants, data source and DBHelper. One test
 * points them at a port with no server and puts them back afterwards, because the other tests in
 * the collection rely on them. Rows stay in the database from test to test, so each test finds its
 * rows by the ids or values it wrote itself.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using Teltatro.Pool.DBPool;
using Teltatro.Pool.Models.Lists;
using Teltatro.Shared;
using Teltatro.Shared.Dto.Lists;
using Xunit;

namespace Teltatro.Tests
{
    [Collection("SqlServer")]
    public class PoolTests
    {
        /// <summary>
        /// Kept for its DataSource, which the connection test compares and the failure test
        /// restores.
        /// </summary>
        readonly SqlServerFixture _db;
        public PoolTests(SqlServerFixture db) { _db = db; }

        /// <summary>
        /// Adds a default-constructed item and returns the highest id afterwards, assuming the new
        /// row got the largest id; with ids 4 and 7 present, the next add returns 8.
        /// </summary>
        static int Added<T>(IPoolBaseList pool, Func<T, int> id)
        {
            Assert.True(pool.AddNewItem(Activator.CreateInstance<T>()));
            return pool.GetItems<T>().Max(id);
        }

        [Fact]
        public void DBHelperConnectsWithConstants()
        {
            // The connection comes back already open and uses the fixture's data source.
            var cnn = new DBHelper().SQLConnection;
            Assert.Equal(ConnectionState.Open, cnn.State);
            Assert.Equal(_db.DataSource, cnn.DataSource);
        }

        [Fact]
        public void FailuresReachOnTryErrorAndPoolsReturnDefaults()
        {
            var errors = new List<Exception>();
            try
            {
                // A free port has no server listening, so every query fails; a new DBHelper is
                // built because it takes the data source from the constant.
                Constants.GStr_DataSource = $"127.0.0.1,{SqlServerFixture.FreePort()}";
                Constants.G_DBPool = new DBHelper();
                Constants.G_DBPool.OnTryError += (s, e) => errors.Add(e);
                // Failed reads give an empty list and a null item instead of throwing, and the
                // SqlException reaches OnTryError.
                Assert.Empty(new CPoolNews().GetItems<CNews>());
                Assert.Null(new CPoolWorkers().GetItemById<CWorker>(1));
                Assert.Contains(errors, e => e is System.Data.SqlClient.SqlException);
            }
            finally
            {
                // Restores the global data source and helper so later tests in the collection
                // reach the server again.
                Constants.GStr_DataSource = _db.DataSource;
                Constants.G_DBPool = new DBHelper();
            }
        }

        [Fact]
        public void CheckLoginGivesIdDeactivatedOrUnknown()
        {
            var pool = new CPoolWorkers();
            int id = Added<CWorker>(pool, w => w.Id);
            var w = pool.GetItemById<CWorker>(id);
            w.WinAppLogin = "anna"; w.WinAppPassword = "pw"; w.WinAppActiv = true;
            Assert.True(pool.UpdateItem(w));
            var login = new CPoolLogin();
            // CheckLogin gives the worker's id for an active login, -1 once the login is
            // deactivated, and 0 for a wrong password.
            Assert.Equal(id, login.CheckLogin("anna", "pw"));
            w.WinAppActiv = false;
            pool.UpdateItem(w);
            Assert.Equal(-1, login.CheckLogin("anna", "pw"));
            Assert.Equal(0, login.CheckLogin("anna", "wrong"));
        }

        [Fact]
        public void UsersListGetUpdate()
        {
            SqlServerFixture.Insert("tblUsers", "Login,Name,Enable", "u3", "Olga", true);
            var pool = new CPoolUsers();
            // Single expects exactly one row with this login.
            int id = pool.GetItems<CUser>().Single(u => u.Login == "u3").Id;
            var user = pool.GetItemById<CUser>(id);
            Assert.Equal("Olga", user.Name);
            // BirthDate is a string, so the read-back value is parsed before it is compared as a
            // date.
            user.SurName = "Petrova"; user.BirthDate = "2000-01-02"; user.Photo = new byte[] { 1, 2 }; user.Enable = false;
            Assert.True(pool.UpdateItem(user));
            user = pool.GetItemById<CUser>(id);
            Assert.Equal(("Petrova", new DateTime(2000, 1, 2), false), (user.SurName, DateTime.Parse(user.BirthDate), user.Enable));
            Assert.Equal(new byte[] { 1, 2 }, user.Photo);
        }

        [Fact]
        public void WorkersAddGetUpdateDelete()
        {
            var pool = new CPoolWorkers();
            int id = Added<CWorker>(pool, w => w.Id);
            var w = pool.GetItemById<CWorker>(id);
            // A new worker starts with a default name that begins with "New Worker".
            Assert.StartsWith("New Worker", w.Name);
            w.Name = "Ivan"; w.City = "Omsk"; w.BirthDate = new DateTime(1990, 5, 6); w.Photo = new byte[] { 9 };
            // Only admin and finance are set, so the read-back check expects mobile and selling to
            // be false.
            w.RoleAdmin = w.RoleFinance = true;
            Assert.True(pool.UpdateItem(w));
            w = pool.GetItemById<CWorker>(id);
            Assert.Equal(("Ivan", "Omsk", new DateTime(1990, 5, 6), true, false, false, true),
                (w.Name, w.City, w.BirthDate, w.RoleAdmin, w.RoleMobile, w.RoleSelling, w.RoleFinance));
            Assert.Equal(new byte[] { 9 }, w.Photo);
            Assert.Contains(pool.GetItems<CWorker>(), x => x.Id == id && x.Name == "Ivan");
            Assert.True(pool.DeleteItem(id));
            Assert.DoesNotContain(pool.GetItems<CWorker>(), x => x.Id == id);
        }

        [Fact]
        public void FilesAndFolders()
        {
            var pool = new CPoolFiles();
            // AddedDirectory takes a parent path and a name, building the folders /tree/outer,
            // /tree/outer/inner and /tree/outer2.
            Assert.True(pool.AddedDirectory("/tree", "outer"));
            Assert.True(pool.AddedDirectory("/tree/outer", "inner"));
            Assert.True(pool.AddedDirectory("/tree", "outer2"));
            Assert.True(pool.AddNewItem(new CFile { Location = "/tree/outer2" }));
            Assert.True(pool.AddNewItem(new CFile { Location = "/tree/outer/inner" }));
            var file = pool.GetItemsWithLocation<CFile>("/tree/outer/inner").Single();
            file = pool.GetItemById<CFile>(file.Id);
            file.Extension = "png"; file.Data = new byte[] { 7, 8 };
            Assert.True(pool.UpdateItem(file));
            Assert.True(pool.CopyItem(file));
            // The copy leaves two files at the inner path; the outer path, where no file was
            // added, has no entry.
            Assert.Equal(2, pool.LocationsCounts()["/tree/outer/inner"]);
            Assert.False(pool.LocationsCounts().ContainsKey("/tree/outer"));
            // Renaming a folder also moves what lies under it: the file's location becomes
            // /tree/renamed/inner while its extension and data stay.
            Assert.True(pool.RenameDirectory("/tree/outer", "renamed"));
            var moved = pool.GetItemById<CFile>(file.Id);
            Assert.Equal(("/tree/renamed/inner", "png"), (moved.Location, moved.Extension));
            Assert.Equal(new byte[] { 7, 8 }, moved.Data);
            Assert.Equal(4, pool.GetItems<CFile>().Count(f => f.Location.StartsWith("/tree/renamed")));
            Assert.True(pool.DeleteItem(file.Id));
            // Deleting one file leaves its copy at that location.
            Assert.Single(pool.GetItemsWithLocation<CFile>("/tree/renamed/inner"));
            Assert.True(pool.RenameDirectory("/tree/outer2", "renamed2"));
            // After the second branch is renamed, deleting the first branch leaves two rows under
            // /tree, and deleting the second leaves none.
            Assert.True(pool.DeleteDirectory("/tree/renamed"));
            Assert.Equal(2, pool.GetItems<CFile>().Count(f => f.Location.StartsWith("/tree")));
            Assert.True(pool.DeleteDirectory("/tree/renamed2"));
            Assert.DoesNotContain(pool.GetItems<CFile>(), f => f.Location.StartsWith("/tree"));
        }

        [Fact]
        public void NewsAddUpdateReadDelete()
        {
            var pool = new CPoolNews();
            int id = Added<CNews>(pool, n => n.Id);
            var news = pool.GetItemById<CNews>(id);
            // A new news item starts with a caption that begins with "New News".
            Assert.StartsWith("New News", news.Caption);
            news.Caption = "Sale"; news.DateFrom = new DateTime(2024, 1, 1); news.DateTo = new DateTime(2024, 2, 1);
            Assert.True(pool.UpdateItem(news));
            news = pool.GetItemById<CNews>(id);
            Assert.Equal(("Sale", new DateTime(2024, 1, 1), new DateTime(2024, 2, 1)), (news.Caption, news.DateFrom, news.DateTo));
            Assert.True(pool.DeleteItem(id));
            Assert.DoesNotContain(pool.GetItems<CNews>(), n => n.Id == id);
        }

        [Fact]
        public void NewsWithAClearedDateIsSavedAndOpensWithoutIt()
        {
            var pool = new CPoolNews();
            int id = Added<CNews>(pool, n => n.Id);
            var news = pool.GetItemById<CNews>(id);
            // Only DateTo is cleared; on reopening it must be null while DateFrom and DatePublic
            // keep their values.
            news.DateTo = null;
            Assert.True(pool.UpdateItem(news));
            var reopened = pool.GetItemById<CNews>(id);
            Assert.Equal((news.DateFrom, news.DatePublic, (DateTime?)null), (reopened.DateFrom, reopened.DatePublic, reopened.DateTo));
            pool.DeleteItem(id);
        }

        [Fact]
        public void CatalogsAndCheckProducts()
        {
            var pool = new CPoolCatalogs();
            int id = Added<CCatalog>(pool, c => c.Id);
            var cat = pool.GetItemById<CCatalog>(id);
            cat.Caption = "Shoes"; cat.Body = "<p/>"; cat.IsActive = true;
            Assert.True(pool.UpdateItem(cat));
            cat = pool.GetItemById<CCatalog>(id);
            // IdGroup reads back as 1 though the test never sets it.
            Assert.Equal(("Shoes", "<p/>", true, 1), (cat.Caption, cat.Body, cat.IsActive, cat.IdGroup));
            // CheckProducts is true while no product names the catalog and false once one does;
            // that product is deleted before the catalog.
            Assert.True(pool.CheckProducts(id));
            var products = new CPoolProducts();
            var product = products.GetItemById<CProduct>(Added<CProduct>(products, p => p.Id));
            product.IdCatalog = id;
            products.UpdateItem(product);
            Assert.False(pool.CheckProducts(id));
            products.DeleteItem(product.Id);
            Assert.True(pool.DeleteItem(id));
            Assert.DoesNotContain(pool.GetItems<CCatalog>(), c => c.Id == id);
        }

        [Fact]
        public void CatalogGroupsListTheFirstGroup()
        {
            // The catalog group with id 1 is expected to exist already, with a name.
            Assert.Contains(new CPoolCatalogsGroup().GetItems<CCatalogsGroup>(), g => g.Id == 1 && g.Name != null);
        }

        [Fact]
        public void BrandsList()
        {
            // Insert returns the new row's id, which the list must then contain with its name.
            int id = SqlServerFixture.Insert("tblBrands", "Name", "Acme");
            Assert.Contains(new CPoolBrands().GetItems<CBrand>(), b => b.Id == id && b.Name == "Acme");
        }

        [Fact]
        public void ProductsWithBrand()
        {
            int brand = SqlServerFixture.Insert("tblBrands", "Name", "Zeta");
            var pool = new CPoolProducts();
            int id = Added<CProduct>(pool, p => p.Id);
            var product = pool.GetItemById<CProduct>(id);
            product.Name = "Boot"; product.IdBrand = brand; product.IdCatalog = 5;
            Assert.True(pool.UpdateItem(product));
            product = pool.GetItemById<CProduct>(id);
            // Reading a product by id joins its brand, so TBL_Brands carries the brand's name.
            Assert.Equal(("Boot", brand, 5, "Zeta"), (product.Name, product.IdBrand, product.IdCatalog, product.TBL_Brands.Name));
            Assert.Contains(pool.GetItems<CProduct>(), p => p.Id == id && p.TBL_Brands.Name == "Zeta");
            Assert.True(pool.DeleteItem(id));
            Assert.DoesNotContain(pool.GetItems<CProduct>(), p => p.Id == id);
        }

        [Fact]
        public void ArticlesWithProduct()
        {
            var products = new CPoolProducts();
            int productId = Added<CProduct>(products, p => p.Id);
            var pool = new CPoolArticles();
            int id = Added<CArticle>(pool, a => a.Id);
            var article = pool.GetItemById<CArticle>(id);
            // A new article starts with no product.
            Assert.Null(article.IdProduct);
            article.ISBN = "978-3"; article.IdProduct = productId;
            Assert.True(pool.UpdateItem(article));
            article = pool.GetItemById<CArticle>(id);
            Assert.Equal(("978-3", productId), (article.ISBN, article.IdProduct));
            // The list joins each article's product, whose default name begins with "New Product".
            Assert.Contains(pool.GetItems<CArticle>(), a => a.Id == id && a.TBL_Product.Name.StartsWith("New Product"));
            Assert.True(pool.DeleteItem(id));
            Assert.DoesNotContain(pool.GetItems<CArticle>(), a => a.Id == id);
        }

        [Fact]
        public void SalesListAndGet()
        {
            // Builds the chain a sale reads: user, brand, file, catalog whose CaptionImage holds
            // the file id as text, product of that brand and catalog, article of that product, and
            // the sale itself with state 1.
            int user = SqlServerFixture.Insert("tblUsers", "Login,Name,SurName,Phone,Enable", "u12", "Lena", "Orlova", "+7 1", true);
            int brand = SqlServerFixture.Insert("tblBrands", "Name", "Nord");
            int file = SqlServerFixture.Insert("tblFiles", "Name,Location,Data", "logo", "/sales", new byte[] { 3 });
            int catalog = SqlServerFixture.Insert("tblCatalogs", "Caption,CaptionImage,IsActive", "Hats", file.ToString(), true);
            int product = SqlServerFixture.Insert("tblProducts", "Name,IdBrand,IdCatalog", "Cap", brand, catalog);
            int article = SqlServerFixture.Insert("tblArticles", "ISBN,IdProduct", "A-12", product);
            int id = SqlServerFixture.Insert("tblSellings", "IdUser,IdArticle,IdState,DateOfSale", user, article, 1, new DateTime(2024, 3, 4));
            var pool = new CPoolSellings();
            Assert.Contains(pool.GetItems<CSelling>(), s => s.Id == id && s.TBL_User.Name == "Lena" && s.TBL_Article.ISBN == "A-12" && s.TBL_Article.TBL_Product.Name == "Cap");
            var sale = pool.GetItemById<CSelling>(id);
            Assert.Equal(("Orlova", "+7 1", "Cap", "Nord", new DateTime(2024, 3, 4)),
                (sale.TBL_User.SurName, sale.TBL_User.Phone, sale.TBL_Article.TBL_Product.Name, sale.TBL_Article.TBL_Brand.Name, DateTime.Parse(sale.DateOfSale)));
            // The file's bytes are reached through the sale's article.
            Assert.Equal(new byte[] { 3 }, sale.TBL_Article.TBL_File.Data);
            Assert.False(string.IsNullOrEmpty(sale.TBL_SellingState.Text));
            // The sales pool must refuse to add and to delete; through || the delete runs only
            // when the add has returned false.
            Assert.False(pool.AddNewItem(new CSelling()) || pool.DeleteItem(id));
        }
    }
}
