/*
 * Loads one article and lets the user edit it together with its linked product. The constructor
 * reads the article, every product and every brand. It then selects the product whose Id equals
 * the article's IdProduct, and the brand matching that product's IdBrand. Setting SelectProduct
 * fetches the product's catalog, and setting SelectedCatalog loads that catalog's caption image,
 * so one selection cascades into the other two properties. OkCommand checks ISBN, writes the
 * product Id back into the article and saves it; only on success does it raise OnCloseWithOk and
 * close. Cancel comes from BaseItemVm.
 */
using System;
using System.Collections.Generic;
using Teltatro.Pool.DBPool;
using Teltatro.Shared;
using Teltatro.Shared.Dto.Lists;

namespace Teltatro.Gui.ViewModel.Dialogs
{
    public class ArticleItemVm : BaseItemVm
    {
        #region DEFAULT CODE

        public event EventHandler<Object> OnCloseWithOk;

        /// <summary>
        /// Each dialog instance creates its own pool objects and uses them for every lookup and for
        /// the save.
        /// </summary>
        private CPoolFiles _serviceFiles = new CPoolFiles();
        private CPoolProducts _serviceProducts = new CPoolProducts();
        private CPoolArticles _serviceArticles = new CPoolArticles();
        private CPoolBrands _serviceBrands = new CPoolBrands();

        public ArticleItemVm(Int32 articleId)
        {
            TitleDialog = "Код на упаковке товара";

            ProductsList = _serviceProducts.GetItems<CProduct>();
            SelectedArticle = _serviceArticles.GetItemById<CArticle>(articleId);
            _brandsList = _serviceBrands.GetItems<CBrand>();

            // If no product matches, SelectProduct stays null. If several share the Id, the last
            // one wins.
            foreach (CProduct item in ProductsList)
            {
                if (item.Id == SelectedArticle.IdProduct)
                {
                    SelectProduct = item;
                }
            }

            foreach (CBrand brand in _brandsList)
            {
                // With no product chosen, this return ends the constructor on the first brand,
                // leaving SelectedBrand null. With an empty brand list the check never runs.
                if (SelectProduct == null)
                    return;

                if (brand.Id == SelectProduct.IdBrand)
                {
                    SelectedBrand = brand;
                }
            }

        }
        #endregion

        private List<CProduct> _productsList;
        private CArticle _selectedArticle;
        private CProduct _selectedProduct;
        private CBrand _selectedBrand;
        private CCatalog _selectedCatalog;
        private CFile _Image;
        private List<CBrand> _brandsList;

        #region PROPERTIES
        public List<CProduct> ProductsList
        {
            get { return _productsList; }
            set
            {
                _productsList = value;
                OnPropertyChanged("ProductsList");
            }
        }
        public CArticle SelectedArticle
        {
            get { return _selectedArticle; }
            set
            {
                _selectedArticle = value;
                OnPropertyChanged("SelectedArticle");
            }
        }

        public CProduct SelectProduct
        {
            get { return _selectedProduct; }
            set
            {
                // The catalog is assigned before the field, so ViewCatalogImage still sees the
                // previous catalog. value must be non-null because its IdCatalog is read. This
                // setter raises no change notification for SelectProduct itself.
                SelectedCatalog = new CPoolCatalogs().GetItemById<CCatalog>(value.IdCatalog);
                _selectedProduct = value;
            }
        }
        public CCatalog SelectedCatalog
        {
            get { return _selectedCatalog; }
            set
            {
                // Must run before the field is assigned, because ViewCatalogImage compares against
                // the old catalog. If the order were swapped, the Ids would always match and the
                // image would never load.
                ViewCatalogImage(value);
                _selectedCatalog = value;
                OnPropertyChanged("SelectedCatalog");
            }
        }

        public CBrand SelectedBrand
        {
            get { return _selectedBrand; }
            set
            {
                _selectedBrand = value;
                OnPropertyChanged("SelectedBrand");
            }
        }

        public CFile SelectedItemImage
        {
            get { return _Image; }
            set
            {
                _Image = value;
                OnPropertyChanged("SelectedItemImage");
            }
        }
        #endregion

        #region COMMANDS
        private CoreWpf.Commands.DelegateCommand<object> _mOkCommand = null;
        /// <summary>
        /// The command is built on first read, and that same instance is returned afterwards.
        /// </summary>
        public System.Windows.Input.ICommand OkCommand
        {
            get
            {
                if (_mOkCommand == null)
                    _mOkCommand = new CoreWpf.Commands.DelegateCommand<object>(OkExecute, OkCanExecute);
                return _mOkCommand;
            }
        }
        private Boolean OkCanExecute(object obj)
        {
            return true;
        }
        private void OkExecute(object obj)
        {
            if (CheckPlausibility())
            {
                // Only the product link and the fields bound to SelectedArticle are saved. The
                // brand is shown but never written back. With no product selected the stored
                // product link is kept.
                SelectedArticle.IdProduct = _selectedProduct?.Id ?? SelectedArticle.IdProduct;
                // If the update fails, the dialog stays open and the edits remain in
                // SelectedArticle.
                if (_serviceArticles.UpdateItem<CArticle>(SelectedArticle))
                {
                    OnCloseWithOk?.Invoke(this, SelectedArticle);
                    Close();
                }
            }
        }

        /// <summary>
        /// Only ISBN is checked: null or "" shows a message box and blocks the save. A whitespace
        /// value passes.
        /// </summary>
        private Boolean CheckPlausibility()
        {
            if (String.IsNullOrEmpty(SelectedArticle.ISBN))
            {
                System.Windows.MessageBox.Show("Поле 'ISBN' не может быть пустым", "ошибка", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                return false;
            }
            return true;
        }
        #endregion



        /// <summary>
        /// Clears the preview when the catalog is null or has no CaptionImage. Otherwise it loads
        /// the file whose Id is CaptionImage parsed as an integer, but only if the catalog differs
        /// by Id from the stored one. Example: stored catalog 5 and new catalog 5 leaves the image
        /// unchanged; new catalog 7 with CaptionImage "12" loads file 12. A non-numeric
        /// CaptionImage makes Int32.Parse throw.
        /// </summary>
        private void ViewCatalogImage(CCatalog ctlg)
        {
            if ((ctlg == null) || (ctlg.CaptionImage == null))
            {
                SelectedItemImage = null;
                return;
            }
            if ((_selectedCatalog == null) || (ctlg.Id != _selectedCatalog.Id))
            {
                if (ctlg.CaptionImage != null)
                {
                    Int32 id = Int32.Parse(ctlg.CaptionImage);
                    SelectedItemImage = _serviceFiles.GetItemById<CFile>(id);
                }
            }
        }

    }
}
