/*
 * Edits one catalog: its caption, caption image, HTML body, group and a list of extra images. The
 * Images field is a comma-separated string of file Ids. RefreshImagesList rebuilds ItemsImage from
 * it after every add or remove, fetching one file per Id. CaptionImage holds a single file Id as
 * text. The file pickers and the HTML editor write straight into SelectedItem through their
 * OnCloseWithOk handlers. Nothing reaches the database until OkCommand passes the caption check
 * and UpdateItem succeeds; it then raises OnCloseWithOk and closes. The class derives from MsgVm
 * directly and declares its own Cancel command.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using Teltatro.Gui.ViewModel.MsgBoxs;
using Teltatro.Pool.DBPool;
using Teltatro.Pool.Models.Lists;
using Teltatro.Shared;
using Teltatro.Shared.Dto.Lists;

namespace Teltatro.Gui.ViewModel.Dialogs
{
    public class CatalogItemVm : MsgVm
    {
        #region DEFAULT CODE

        public event EventHandler<Object> OnCloseWithOk;

        private CPoolCatalogs _ServiceCatalog = new CPoolCatalogs();
        private CPoolFiles _ServiceFiles = new CPoolFiles();
        private CPoolCatalogsGroup _ServiceCatalogGroup = new CPoolCatalogsGroup();

        public CatalogItemVm(Int32 catalogId)
        {
            TitleDialog = "Каталог в мобильном приложении";

            SelectedItem = _ServiceCatalog.GetItemById<CCatalog>(catalogId);
            // A null CaptionImage means no preview. A non-numeric value makes Int32.Parse throw.
            if (SelectedItem.CaptionImage != null)
            {
                Int32 id = Int32.Parse(SelectedItem.CaptionImage);
                SelectedItemImage = _ServiceFiles.GetItemById<CFile>(id);
            }

            // Must run after SelectedItem is set, because the image list is built from
            // SelectedItem.Images.
            RefreshImagesList();
            RefreshListGroups();
        }

        /// <summary>
        /// Replaces the collection instead of clearing it, so the change notification makes the
        /// view rebind. Example: Images "3,8" gives two new CFile entries, Ids 3 and 8, each
        /// carrying only Id and Data. An empty piece, as in "3,,8", would make Int32.Parse throw.
        /// </summary>
        private void RefreshImagesList()
        {
            ItemsImage = new ObservableCollection<CFile>();
            if (!String.IsNullOrEmpty(SelectedItem.Images))
            {
                foreach(String x in SelectedItem.Images.Split(','))
                {
                    Int32 id = Int32.Parse(x);
                    ItemsImage.Add(new CFile { Id = id, Data = _ServiceFiles.GetItemById<CFile>(id).Data });
                }
            }
        }

        private void RefreshListGroups()
        {
            // This empty list is replaced at once by the pool result. Assigning through the
            // property also raises the change notification.
            _ListCatalogsGroup = new List<CCatalogsGroup>();
            ListCatalogsGroup = _ServiceCatalogGroup.GetItems<CCatalogsGroup>();
        }
        #endregion

        private CCatalog _SelectedItem;
        private CFile _Image;
        private ObservableCollection<CFile> _ItemsImage;
        private List<CCatalogsGroup> _ListCatalogsGroup;

        #region PROPERTIES
        public CCatalog SelectedItem
        {
            get { return _SelectedItem; }
            set
            {
                _SelectedItem = value;
                OnPropertyChanged("SelectedItem");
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
        public ObservableCollection<CFile> ItemsImage
        {
            get { return _ItemsImage; }
            set
            {
                _ItemsImage = value;
                OnPropertyChanged("ItemsImage");
            }
        }
        public List<CCatalogsGroup> ListCatalogsGroup
        {
            get { return _ListCatalogsGroup; }
            set
            {
                _ListCatalogsGroup = value;
                OnPropertyChanged("ListCatalogsGroup");
            }
        }
        /// <summary>
        /// Derived from SelectedItem.IdGroup on every read: it returns the first group with that
        /// Id, or null if none matches. The setter stores only the Id, so value must be non-null;
        /// the getter then finds the group again by Id.
        /// </summary>
        public CCatalogsGroup SelectedCatalogsGroup
        {
            get 
            {
                foreach(CCatalogsGroup item in ListCatalogsGroup)
                {
                    if (item.Id == SelectedItem.IdGroup)
                        return item;
                }
                return null;
            }
            set
            {
                SelectedItem.IdGroup = value.Id;
                OnPropertyChanged("SelectedCatalogsGroup");
            }
        }
        #endregion

        #region COMMANDS
        private CoreWpf.Commands.DelegateCommand<object> _mCancelCommand = null;
        private CoreWpf.Commands.DelegateCommand<object> _mOkCommand = null;
        private CoreWpf.Commands.DelegateCommand<object> _mLoadImageCommand = null;
        private CoreWpf.Commands.DelegateCommand<object> _mEditHtmlTextCommand = null;
        private CoreWpf.Commands.DelegateCommand<object> _mImageRemoveCommand = null;
        private CoreWpf.Commands.DelegateCommand<object> _mLoadImageToListCommand = null;

        public System.Windows.Input.ICommand CancelCommand
        {
            get
            {
                if (_mCancelCommand == null)
                    _mCancelCommand = new CoreWpf.Commands.DelegateCommand<object>(CancelExecute, CancelCanExecute);
                return _mCancelCommand;
            }
        }
        private Boolean CancelCanExecute(object obj)
        {
            return true;
        }
        private void CancelExecute(object obj)
        {
            Close();
        }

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
                // Saves the whole catalog, including body and image changes made through the other
                // commands since the dialog opened.
                if (_ServiceCatalog.UpdateItem<CCatalog>(SelectedItem))
                {
                    OnCloseWithOk?.Invoke(this, SelectedItem);
                    Close();
                }
            }
        }
        public System.Windows.Input.ICommand LoadImageCommand
        {
            get
            {
                if (_mLoadImageCommand == null)
                    _mLoadImageCommand = new CoreWpf.Commands.DelegateCommand<object>(OkLoadImageExecute, OkLoadImageCanExecute);
                return _mLoadImageCommand;
            }
        }
        private Boolean OkLoadImageCanExecute(object obj)
        {
            return true;
        }
        /// <summary>
        /// ShowModal blocks until the picker closes. OnCloseSelectedFiles runs only if the picker
        /// raises its OK event.
        /// </summary>
        private void OkLoadImageExecute(object obj)
        {
            ViewModel.Dialogs.Files.FilesSelecterVm vm = new ViewModel.Dialogs.Files.FilesSelecterVm();
            ViewModel.Windows.WindowsDialogManagerVm win = new ViewModel.Windows.WindowsDialogManagerVm(vm);
            vm.OnCloseWithOk += OnCloseSelectedFiles;
            win.ShowModal();
        }

        /// <summary>
        /// e must be a CFile. Its Id is stored as text in CaptionImage, and the preview is fetched
        /// again from the files pool rather than reusing e.
        /// </summary>
        private void OnCloseSelectedFiles(object sender, Object e)
        {
            Int32 fileId = (e as CFile).Id;
            SelectedItem.CaptionImage = fileId.ToString();
            SelectedItemImage = _ServiceFiles.GetItemById<CFile>(fileId);
        }

        /// <summary>
        /// Only Caption is checked: null or "" shows a message box and blocks the save.
        /// </summary>
        private Boolean CheckPlausibility()
        {
            if (String.IsNullOrEmpty(SelectedItem.Caption))
            {
                System.Windows.MessageBox.Show("Поле 'Caption' не может быть пустым", "ошибка", System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                return false;
            }

            return true;
        }

        public System.Windows.Input.ICommand EditHtmlTextCommand
        {
            get
            {
                if (_mEditHtmlTextCommand == null)
                    _mEditHtmlTextCommand = new CoreWpf.Commands.DelegateCommand<object>(OkEditHtmlExecute, OkEditHtmlCanExecute);
                return _mEditHtmlTextCommand;
            }
        }
        private Boolean OkEditHtmlCanExecute(object obj)
        {
            return true;
        }
        /// <summary>
        /// Opens the editor modally and on top, starting from the current body. Body is replaced
        /// only if the editor raises OnCloseWithOk; otherwise it is left as it was.
        /// </summary>
        private void OkEditHtmlExecute(object obj)
        {
            View.Dialogs.HtmlEditor htmlEditorView = new View.Dialogs.HtmlEditor();
            HtmlEditorVm vm = new HtmlEditorVm(htmlEditorView);
            vm.BodyView = SelectedItem.Body;
            htmlEditorView.DataContext = vm;

            htmlEditorView.Topmost = true;
            vm.OnCloseWithOk += OnCloseEdithtml;
            htmlEditorView.ShowDialog();
        }

        private void OnCloseEdithtml(object sender, String e)
        {
            SelectedItem.Body = e;
        }

        public System.Windows.Input.ICommand ImageRemoveCommand
        {
            get
            {
                if (_mImageRemoveCommand == null)
                    _mImageRemoveCommand = new CoreWpf.Commands.DelegateCommand<object>(ImageRemoveExecute, ImageRemoveCanExecute);
                return _mImageRemoveCommand;
            }
        }

        private Boolean ImageRemoveCanExecute(object obj)
        {
            return true;
        }

        /// <summary>
        /// Removes every occurrence of the clicked file's Id from the Images string, then tidies
        /// the commas. Example: "3,8,3,5" with 3 removed gives "8,5". obj must be a CFile.
        /// </summary>
        private void ImageRemoveExecute(object obj)
        {
            String imgs = SelectedItem.Images;

            String removedId = ((CFile)obj).Id.ToString();
            imgs = String.Join(",", imgs.Split(',').Where(x => x != removedId));
            // Each pass roughly halves a run of commas, so ten passes collapse any run of up to
            // 1024 to one. Example: ",,,," becomes ",," and then ",".
            for (int i = 0; i < 10; i++)
            {
                imgs = imgs.Replace(",,", ",");
            }
            // One leading and one trailing comma are enough to strip, because runs were already
            // collapsed to single commas.
            if (imgs.StartsWith(","))
            {
                imgs = imgs.Substring(1);
            }
            if (imgs.EndsWith(","))
            {
                imgs = imgs.Substring(0, imgs.Length - 1);
            }
            SelectedItem.Images = imgs;

            RefreshImagesList();
        }


        public System.Windows.Input.ICommand LoadImageToListCommand
        {
            get
            {
                if (_mLoadImageToListCommand == null)
                    _mLoadImageToListCommand = new CoreWpf.Commands.DelegateCommand<object>(OkLoadImageToListExecute, OkLoadImageToListCanExecute);
                return _mLoadImageToListCommand;
            }
        }
        private Boolean OkLoadImageToListCanExecute(object obj)
        {
            return true;
        }
        private void OkLoadImageToListExecute(object obj)
        {
            ViewModel.Dialogs.Files.FilesSelecterVm vm = new ViewModel.Dialogs.Files.FilesSelecterVm();
            ViewModel.Windows.WindowsDialogManagerVm win = new ViewModel.Windows.WindowsDialogManagerVm(vm);
            vm.OnCloseWithOk += OnCloseSelectedFilesToList;
            win.ShowModal();
        }

        private void OnCloseSelectedFilesToList(object sender, Object e)
        {
            Int32 fileId = (e as CFile).Id;
            // Adds a comma only when the list already has content. Example: null or "" plus 12
            // gives "12"; "3,8" plus 12 gives "3,8,12". Duplicates are not checked, so the same
            // file can be listed and shown twice.
            SelectedItem.Images += String.IsNullOrEmpty(SelectedItem.Images) ? String.Format("{0}", fileId) : String.Format(",{0}", fileId);
            RefreshImagesList();
        }
        #endregion


    }
}
