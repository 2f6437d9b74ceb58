/*
 * Backs a dialog for one sale record, loaded by id in the constructor. The image and brand are
 * read straight through the sale's article, so the item and its TBL_Article must be non-null when
 * bindings read them, and for the image so must TBL_File. OK raises OnCloseWithOk with the item
 * and closes the dialog.
 */
using System.Windows.Input;
using Teltatro.Gui.ViewModel.Dialogs;
using Teltatro.Pool.DBPool;
using Teltatro.Shared;
using Teltatro.Shared.Dto.Lists;
using System;

namespace Teltatro.Gui.ViewModel.Dialogs 
{
    public class SellingItemVm : BaseItemVm
    {
        private CPoolSellings _serviceSelling = new CPoolSellings();

        public event EventHandler<object> OnCloseWithOk;

        public SellingItemVm(int sellingId)
        {
            TitleDialog = "Отчёт о продаже";
            SelectedItem = _serviceSelling.GetItemById<CSelling>(sellingId);
            
            // Assigning null stores nothing; it only raises the notifications so bindings read the
            // image and brand of the loaded sale.
            SelectedItemImage = null;
            SelectedItemBrand = null;
        }

        #region Property's

        private CSelling _Item;

        public CSelling SelectedItem {
            get => _Item;
            set 
            {
                _Item = value;
                OnPropertyChanged(nameof(SelectedItem));
            }
        }

        public byte[] SelectedItemImage
        {
            // Returns the stored bytes of the article's file as they are, without the
            // recompression done in the file dialog.
            get => _Item.TBL_Article.TBL_File.Data;
            set
            {
                OnPropertyChanged(nameof(SelectedItemImage));
            }
        }

        public CBrand SelectedItemBrand
        {
            get => _Item.TBL_Article.TBL_Brand;
            set
            {
                OnPropertyChanged(nameof(SelectedItemBrand));
            }
        }

        #endregion

        #region OkCommand

        private System.Windows.Input.ICommand _mOkCommand;

       
        public System.Windows.Input.ICommand OkCommand {
            
            get {
                if(_mOkCommand == null)
                    _mOkCommand = new CoreWpf.Commands.DelegateCommand<object>(OkExecute, OkCanExecute);
                return _mOkCommand;
            }
        }

        
        private bool OkCanExecute(object obj) {
            return true;
        }


        private void OkExecute(object obj) {

            if(CheckPlausibility()) {
                OnCloseWithOk?.Invoke(this, this.SelectedItem);
                Close();
            }

        }

        /// <summary>
        /// Accepts every state, so OK always raises the event and closes.
        /// </summary>
        private bool CheckPlausibility() {
            
            return true;
        }
        #endregion
    }
}
