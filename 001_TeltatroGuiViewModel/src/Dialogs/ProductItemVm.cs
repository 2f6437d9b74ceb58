/*
 * Edits one product and lets the user pick its brand and catalog. The constructor loads the
 * product and the full brand and catalog lists. It selects the entries whose Ids match IdBrand and
 * IdCatalog, and shows the selected catalog's caption image. Changing SelectedCatalog refreshes
 * that preview through ViewCatalogImage. OkCommand checks the name, copies the chosen brand and
 * catalog Ids into the product and saves it; only on success does it raise OnCloseWithOk and
 * close.
 */
using System;
using System.Collections.Generic;
using Teltatro.Pool.DBPool;
using Teltatro.Shared;
using Teltatro.Shared.Dto.Lists;

namespace Teltatro.Gui.ViewModel.Dialogs
{
    public class ProductItemVm : BaseItemVm
    {
        #region DEFAULT CODE

        public event EventHandler<Object> OnCloseWithOk;

        private Pool.DBPool.CPoolProducts _serviceProduct = new Pool.DBPool.CPoolProducts();
        private Pool.DBPool.CPoolFiles _serviceFiles = new Pool.DBPool.CPoolFiles();

        public ProductItemVm(Int32 productId)
        {
            TitleDialog = "Акционный товар на продажу";

            SelectedItem = _serviceProduct.GetItemById<CProduct>(productId);
            BrandsList = new CPoolBrands().GetItems<CBrand>();
            // The loops read the backing fields that the property setters just filled. If Ids
            // repeat, the last match wins; if none matches, the selection stays null.
            foreach (CBrand brand in _brandsList)
            {
                if (brand.Id == _selectedItem.IdBrand)
                {
                    SelectedBrand = brand;
                }
            }

            CatalogsList = new CPoolCatalogs().GetItems<CCatalog>();
            foreach (CCatalog catalog in _catalogsList)
            {
                if (catalog.Id == _selectedItem.IdCatalog)
                {
                    SelectedCatalog = catalog;
                    // The SelectedCatalog setter has already loaded the image, so this call finds
                    // the same Id and changes nothing. Example: catalog 4 with CaptionImage "9"
                    // loads file 9 in the setter, and here the Ids are equal.
                    ViewCatalogImage(catalog);
                }
            }
        }
        #endregion

        private CProduct _selectedItem;
        private List<CBrand> _brandsList;
        private CBrand _selectedBrand;
        private List<CCatalog> _catalogsList;
        private CCatalog _selectedCatalog;

        #region PROPERTIES
        public CProduct SelectedItem
        {
            get { return _selectedItem; }
            set
            {
                _selectedItem = value;
                OnPropertyChanged("SelectedItem");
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
        public CCatalog SelectedCatalog
        {
            get { return _selectedCatalog; }
            set
            {
                // Must run before the field is assigned, because ViewCatalogImage detects a change
                // by comparing against the old catalog.
                ViewCatalogImage(value);
                _selectedCatalog = value;
                OnPropertyChanged("SelectedCatalog");
            }
        }

        public List<CBrand> BrandsList
        {
            get { return _brandsList; }
            set
            {
                _brandsList = value;
                OnPropertyChanged("BrandsList");
            }
        }
        public List<CCatalog> CatalogsList
        {
            get { return _catalogsList; }
            set
            {
                _catalogsList = value;
                OnPropertyChanged("CatalogsList");
            }
        }

        private CFile _Image;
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
            // If no brand or catalog was matched or picked, the stored one is kept.
            if (CheckPlausibility())
            {
                SelectedItem.IdBrand = SelectedBrand?.Id ?? SelectedItem.IdBrand;
                SelectedItem.IdCatalog = SelectedCatalog?.Id ?? SelectedItem.IdCatalog;
                if (_serviceProduct.UpdateItem<CProduct>(SelectedItem))
                {
                    OnCloseWithOk?.Invoke(this, SelectedItem);
                    Close();
                }
            }
        }

        /// <summary>
        /// Only Name is checked: null or "" shows a message box and blocks the save.
        /// </summary>
        private Boolean CheckPlausibility()
        {
            if (String.IsNullOrEmpty(_selectedItem.Name))
            {
                System.Windows.MessageBox.Show("Поле 'имя' не может быть пустым", "ошибка", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                return false;
            }
            return true;
        }
        #endregion


        /// <summary>
        /// Clears the preview for a null catalog or a null CaptionImage. Otherwise it loads the
        /// file whose Id is CaptionImage parsed as an integer, but only when the catalog Id differs
        /// from the stored one. Example: stored 3, new 6 with "15" loads file 15; stored 6, new 6
        /// keeps the current preview.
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
