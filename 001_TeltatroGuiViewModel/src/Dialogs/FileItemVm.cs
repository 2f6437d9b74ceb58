/*
 * Edits one stored file record in a dialog: it loads the record by id, lets the user replace its
 * content from disk and set an encoder quality and a size factor, and on OK writes back the
 * recompressed bytes. The preview and size text are not stored. Every read recomputes them from
 * the current Data and the two settings. Each setter that changes one of these inputs only raises
 * their change notifications, so bindings read them again. OK validates Name and Location, swaps
 * Data for the preview bytes, rewrites Location to forward slashes with a leading slash and
 * updates the record through the pool.
 */
using System;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Forms;
using System.Windows.Input;
using Teltatro.Gui.Helpers;
using Teltatro.Pool.DBPool;
using Teltatro.Shared.Dto.Lists;
using MessageBox = System.Windows.MessageBox;
using OpenFileDialog = System.Windows.Forms.OpenFileDialog;

namespace Teltatro.Gui.ViewModel.Dialogs {
    public class FileItemVm : BaseItemVm {
        /// <summary>
        /// Pool used both to load the record in the constructor and to update it on OK.
        /// </summary>
        private CPoolFiles _serviceFiles = new CPoolFiles();

        public event EventHandler<object> OnCloseWithOk;

        /// <summary>
        /// Encoder quality starts at 100 and size factor at 1, so the first preview is compressed at
        /// full quality and kept at its size factor 1.
        /// </summary>
        public FileItemVm(int fileId) {
            TitleDialog = "Файлы/Архив в базе данных для мобильного приложения";
            SelectedItem = _serviceFiles.GetItemById<CFile>(fileId);
            ImagingEncoderQuality = 100;
            ImagingSizeQuality = 1;
        }

        #region Property's

        private Visibility _SelectedFileWarning;
        private CFile _SelectedItem;
        private int _ImagingEncoderQuality;
        private int _ImagingSizeQuality;

        /// <summary>
        /// Assigning a new item, such as one built from a chosen disk file, makes the size text and
        /// preview re-read through the two notifying assignments below; the empty and null values
        /// themselves are discarded.
        /// </summary>
        public CFile SelectedItem {
            get => _SelectedItem;
            set {
                _SelectedItem = value;
                SelectedFileLenght = string.Empty;
                SelectedItemImageCompress = null;
                OnPropertyChanged(nameof(SelectedItem));
            }
        }        

        /// <summary>
        /// Each read compresses Data with the current encoder quality and then resizes the result
        /// by the size factor, so every read costs a full recompression; with no Data it returns
        /// null. The setter ignores its value and only raises the notification.
        /// </summary>
        public byte[] SelectedItemImageCompress {
            get {
                if(_SelectedItem.Data is not null)
                    return CImaging.CreateImageNewSize(CImaging.CompressByImageAlg(_SelectedItem.Data, _ImagingEncoderQuality), _ImagingSizeQuality);
                return null;
            }
            set {
                OnPropertyChanged(nameof(SelectedItemImageCompress));
            }
        }

        /// <summary>
        /// As with ImagingSizeQuality, a change only notifies the size text and preview, which pick
        /// up the new value on their next read.
        /// </summary>
        public int ImagingEncoderQuality {
            get => _ImagingEncoderQuality;
            set {
                _ImagingEncoderQuality = value;
                SelectedFileLenght = string.Empty;
                SelectedItemImageCompress = null;
                OnPropertyChanged(nameof(ImagingEncoderQuality));
            }
        }

        public int ImagingSizeQuality {
            get => _ImagingSizeQuality;
            set {
                _ImagingSizeQuality = value;
                SelectedFileLenght = string.Empty;
                SelectedItemImageCompress = null;
                OnPropertyChanged(nameof(ImagingSizeQuality));
            }
        }

        #endregion

        #region COMMAND OkCommand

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
                var data = SelectedItem.Data;
                // The getter runs before the assignment, so it still compresses the old Data; the
                // record is then saved with the compressed, resized bytes rather than the raw
                // file.
                SelectedItem.Data = SelectedItemImageCompress;
                // For example a Location of img\logo becomes /img/logo, and a/b becomes /a/b; one
                // already starting with / keeps its start.
                SelectedItem.Location = SelectedItem.Location.Replace("\\", "/");
                if(!SelectedItem.Location.StartsWith("/"))
                    SelectedItem.Location = "/" + SelectedItem.Location;

                // The dialog closes and reports the item only when the update succeeds; on failure
                // it stays open with the edits and the original data.
                if(_serviceFiles.UpdateItem(SelectedItem)) {
                    OnCloseWithOk?.Invoke(this, SelectedItem);
                    Close();
                } else
                    SelectedItem.Data = data;
            }

        }

        /// <summary>
        /// Checks Name, then Location, and warns only about the first empty one; because it runs
        /// before Location is rewritten, Replace is never called on a null Location.
        /// </summary>
        private bool CheckPlausibility() {
            if(string.IsNullOrEmpty(SelectedItem.Name)) {
                MessageBox.Show("Поле 'Name' не может быть пустым", "ошибка", MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }

            if(string.IsNullOrEmpty(SelectedItem.Location)) {
                MessageBox.Show("Поле 'Расположение ресурса' не может быть пустым", "ошибка", MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }

            return true;
        }
        #endregion

        #region COMMAND CancelCommand

        private System.Windows.Input.ICommand _mCancelCommand;

        public System.Windows.Input.ICommand CancelCommand {
            get {
                if(_mCancelCommand == null)
                    _mCancelCommand = new CoreWpf.Commands.DelegateCommand<object>(CancelExecute, CancelCanExecute);
                return _mCancelCommand;
            }
        }

        private bool CancelCanExecute(object obj) {
            return true;
        }

        private void CancelExecute(object obj) {
            Close();
        }
        #endregion

        #region COMMAND LoadFileCommand

        private System.Windows.Input.ICommand _mLoadFileCommand;

        public System.Windows.Input.ICommand LoadFileCommand {
            get {
                if(_mLoadFileCommand == null)
                    _mLoadFileCommand = new CoreWpf.Commands.DelegateCommand<object>(OkLoadFileExecute, OkLoadFileCanExecute);
                return _mLoadFileCommand;
            }
        }

        private bool OkLoadFileCanExecute(object obj) {
            return true;
        }

        /// <summary>
        /// Builds a fresh CFile from the chosen disk file that keeps the current Id and Location,
        /// so saving overwrites the same record; nothing is stored until OK.
        /// </summary>
        private void OkLoadFileExecute(object obj) {
            OpenFileDialog openFileDialog = new OpenFileDialog {
                CheckPathExists = true,
                CheckFileExists = true
            };

            // The result of ShowDialog is not checked; a cancelled dialog leaves FileName empty,
            // which the test below skips.
            openFileDialog.ShowDialog();
            string path = openFileDialog.FileName;

            if(path is not null && !string.IsNullOrEmpty(path)) {
                FileInfo fi = new FileInfo(path);
                CFile file = new CFile {
                    Id = SelectedItem.Id,
                    Name = string.IsNullOrEmpty(fi.Extension) ? fi.Name : Path.GetFileNameWithoutExtension(fi.Name),
                    Extension = fi.Extension,
                    Data = File.ReadAllBytes(path),
                    Location = SelectedItem.Location
                };
                SelectedItem = file;
            }
        }

        #endregion

        #region FileDetail

        public string SelectedFileLenght {
            get {
                // Reading the size text recompresses the image through SelectedItemImageCompress.
                // The helper, given 500 as its last argument, fills the warning visibility through
                // the ref field. The value then goes through SelectedFileWarning's setter so its
                // binding is notified.
                string result = CHelpers.GetFileSizeVisibility(SelectedItemImageCompress, ref _SelectedFileWarning, 500);
                SelectedFileWarning = _SelectedFileWarning;
                return result;
            }
            set {
                OnPropertyChanged(nameof(SelectedFileLenght));
            }
        }

        public Visibility SelectedFileWarning {
            get => _SelectedFileWarning;
            set {
                _SelectedFileWarning = value;
                OnPropertyChanged(nameof(SelectedFileWarning));
            }
        }

        #endregion
    }
}
