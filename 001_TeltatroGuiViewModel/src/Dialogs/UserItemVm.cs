/*
 * Edits one mobile-app user and previews the user's photo recompressed at a chosen quality.
 * SelectedItemImageCompress stores nothing: every read compresses Photo again with
 * CImaging.CompressByImageAlg at ImagingQuality. SelectedFileLenght likewise recomputes a size
 * text and a warning visibility from those bytes on every read. The setters of both ignore the
 * value and only raise change notifications. SelectedItem and ImagingQuality assign to them purely
 * to make the view re-read. OkCommand replaces Photo with the compressed bytes before saving.
 */
using System;
using Teltatro.Pool.DBPool;
using Teltatro.Shared;

namespace Teltatro.Gui.ViewModel.Dialogs
{
    public class UserItemVm : BaseItemVm
    {
        #region DEFAULT CODE

        public event EventHandler<Object> OnCloseWithOk;

        private CPoolUsers _serviceUsers = new CPoolUsers();

        public UserItemVm(Int32 userId)
        {
            TitleDialog = "Пользователь мобильного приложения";

            SelectedItem = _serviceUsers.GetItemById<CUser>(userId);
            // Assigns the field directly, so no notification is raised during construction.
            // Quality starts at 100.
            _ImagingQuality = 100;
        }
        #endregion


        #region PROPERTIES
        private CUser _SelectedItem;
        public CUser SelectedItem
        {
            get { return _SelectedItem; }
            set
            {
                _SelectedItem = value;
                // These values are discarded. The assignments only fire PropertyChanged so the
                // derived size and image are read again.
                SelectedFileLenght=string.Empty;
                SelectedItemImageCompress= new byte[] { };
                OnPropertyChanged("SelectedItem");
            }
        }
        
        public byte[] SelectedItemImageCompress
        {
            get 
            {
                // _SelectedItem must be non-null. A null Photo yields null, not an empty array.
                if (_SelectedItem.Photo != null)
                {
                    return Teltatro.Gui.Helpers.CImaging.CompressByImageAlg(_SelectedItem.Photo, _ImagingQuality);
                }
                return null;
            }
            set
            {
                OnPropertyChanged("SelectedItemImageCompress");
            }
        }

        /// <summary>
        /// Passed unchanged to the compressor; no range is enforced here.
        /// </summary>
        private int _ImagingQuality;
        public int ImagingQuality
        {
            get { return _ImagingQuality; }
            set
            {
                _ImagingQuality = value;
                SelectedFileLenght = string.Empty;
                SelectedItemImageCompress = new byte[] { };
                OnPropertyChanged("ImagingQuality");
            }
        }

        private System.Windows.Visibility _SelectedFileWarning;
        public string SelectedFileLenght
        {
            get 
            {
                string size = string.Empty;
                if (SelectedItem != null)
                {
                    // Passes the compressed bytes, the warning field by ref and the value 120 to
                    // the helper, and returns its text. The visibility the helper writes is
                    // reassigned through the property so the view is notified. Each read
                    // compresses the photo once more.
                    size = Teltatro.Gui.Helpers.CHelpers.GetFileSizeVisibility(SelectedItemImageCompress, ref _SelectedFileWarning, 120);
                    SelectedFileWarning = _SelectedFileWarning;
                }
                return size; 
            }
            set
            {
                OnPropertyChanged("SelectedFileLenght");
            }
        }

        public System.Windows.Visibility SelectedFileWarning
        {
            get { return _SelectedFileWarning; }
            set
            {
                _SelectedFileWarning = value;
                OnPropertyChanged("SelectedFileWarning");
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
            if (CheckPlausibility())
            {
                // The compressed bytes are saved; if the update fails, the original photo is put
                // back, so a retry compresses it and not the copy.
                var photo = SelectedItem.Photo;
                SelectedItem.Photo = SelectedItemImageCompress;
                if (_serviceUsers.UpdateItem<CUser>(SelectedItem))
                {
                    OnCloseWithOk?.Invoke(this, SelectedItem);
                    Close();
                }
                else
                    SelectedItem.Photo = photo;
            }
        }

        /// <summary>
        /// Only Name is checked: null or "" shows a message box and blocks the save.
        /// </summary>
        private Boolean CheckPlausibility()
        {
            if (String.IsNullOrEmpty(_SelectedItem.Name))
            {
                System.Windows.MessageBox.Show("Поле 'имя' не может быть пустым", "ошибка", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                return false;
            }
            return true;
        }
        #endregion
    }
}
