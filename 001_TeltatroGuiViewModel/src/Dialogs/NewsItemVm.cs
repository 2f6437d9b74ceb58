/*
 * Edits one news item: its caption, caption image and HTML body. The constructor loads the item
 * and, if CaptionImage is set, parses it as a file Id and loads that file for the preview. The
 * HTML editor and the file picker write into SelectedItem through their close handlers. OkCommand
 * validates the caption and saves through the news pool; only on success does it raise
 * OnCloseWithOk with the item and close. The class declares its own CancelCommand with the same
 * closing behaviour, which hides the one inherited from BaseItemVm.
 */
using System;
using System.Windows.Input;
using Teltatro.Pool.DBPool;
using Teltatro.Shared;
using Teltatro.Shared.Dto.Lists;

namespace Teltatro.Gui.ViewModel.Dialogs
{
    public class NewsItemVm : BaseItemVm
    {
        #region DEFAULT CODE

        public event EventHandler<Object> OnCloseWithOk;

        private CPoolNews _ServiceNews;

        public NewsItemVm(Int32 newsId)
        {
            _ServiceNews = new CPoolNews();
            TitleDialog = "Новость в мобильном приложении";

            SelectedItem = _ServiceNews.GetItemById<CNews>(newsId);
            // A null CaptionImage leaves the preview empty. A non-numeric value makes Int32.Parse
            // throw.
            if (SelectedItem.CaptionImage != null)
            {
                Int32 id = Int32.Parse(SelectedItem.CaptionImage);
                // A new files pool is created for each lookup; this class keeps no field for it.
                SelectedItemImage = new CPoolFiles().GetItemById<CFile>(id);
            }
        }

        #endregion

        #region PROPERTIES
        private CNews _SelectedItem;
        public CNews SelectedItem
        {
            get { return _SelectedItem; }
            set
            {
                _SelectedItem = value;
                OnPropertyChanged("SelectedItem");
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
        private CoreWpf.Commands.DelegateCommand<object> _mCancelCommand = null;
        private CoreWpf.Commands.DelegateCommand<object> _mEditHtmlTextCommand = null;
        private CoreWpf.Commands.DelegateCommand<object> _mLoadImageCommand = null;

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
                // If the update fails, the dialog stays open and the edits remain in SelectedItem.
                if (_ServiceNews.UpdateItem<CNews>(SelectedItem))
                {
                    OnCloseWithOk?.Invoke(this, SelectedItem);
                    Close();
                }
            }
        }

        /// <summary>
        /// Only Caption is checked: null or "" shows a message box and blocks the save. Whitespace
        /// passes.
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

        #region COMMANDS
        public ICommand CancelCommand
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
        /// The editor opens modally and on top, starting from the current body. Body changes only
        /// when the editor's OK event calls OnCloseEdithtml.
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
        private void OkLoadImageExecute(object obj)
        {
            ViewModel.Dialogs.Files.FilesSelecterVm vm = new ViewModel.Dialogs.Files.FilesSelecterVm();
            ViewModel.Windows.WindowsDialogManagerVm win = new ViewModel.Windows.WindowsDialogManagerVm(vm);
            vm.OnCloseWithOk += OnCloseSelectedFiles;
            win.ShowModal();
        }
        /// <summary>
        /// e must be a CFile, otherwise the as-cast yields null and reading Id throws. The Id is
        /// stored as text, and the preview is fetched again by that Id.
        /// </summary>
        private void OnCloseSelectedFiles(object sender, Object e)
        {
            Int32 fileId = (e as CFile).Id;

            SelectedItem.CaptionImage = fileId.ToString();
            SelectedItemImage = new CPoolFiles().GetItemById<CFile>(fileId);
        }
        #endregion

        #endregion
    }
}
