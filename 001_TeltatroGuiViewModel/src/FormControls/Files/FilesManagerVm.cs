/*
 * Backs a file manager with two tabs: tab 0 shows a folder tree built from the files' Location
 * strings together with the files of the selected folder, and tab 1 shows a flat list of all
 * files. ReloadView refetches every file; for the tree it rebuilds it from scratch and reselects
 * the previous folder, its parent or the root. Context-menu events from tree nodes add, rename and
 * remove folders or add files through the pool, then reload or reselect so the lists and counts
 * follow. Selecting a folder runs OnSelectedNodeWork, which loads that folder's files and selects
 * the first; the file commands edit, add, copy and delete relative to that selection.
 */
using Teltatro.Gui.Helpers;
using Teltatro.Gui.ViewModel.Dialogs;
using Teltatro.Gui.ViewModel.Dialogs.MsgBoxs;
using Teltatro.Gui.ViewModel.Helpers;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Gui.ViewModel.Windows;
using Teltatro.Pool.DBPool;
using Teltatro.Shared.Dto.Lists;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace Teltatro.Gui.ViewModel.FormControls.Files {
    /// <summary>
    /// Folder tree over stored files. Folders exist only as the Location strings of files;
    /// _nodesByPath maps each full path, such as "/a/b", to its tree node.
    /// </summary>
    public class FilesManagerVm : SteuerElementBase {

        private CPoolFiles _serviceFiles = new CPoolFiles();

        public event EventHandler<string> OnCloseWithOk;

        /// <summary>
        /// SelectedTabIndex is assigned last because its setter calls ReloadView, so constructing
        /// the view model fetches every file and builds the folder tree at once.
        /// </summary>
        public FilesManagerVm() {
            SelectedFileWarning = Visibility.Hidden;
            SelectedFileLenght = string.Empty;
            SelectedTabIndex = 0;
        }

        /// <summary>
        /// Refetches every file on each call. Tab 0 rebuilds the tree and tries to keep the folder
        /// selection, and tab 1 just shows the full list; any other index only refreshes
        /// _ListItems.
        /// </summary>
        public void ReloadView() {
            _ListItems = _serviceFiles.GetItems<CFile>();

            switch(SelectedTabIndex) {
                case 0:
                    // The old node object is not part of the rebuilt tree; only its Location and
                    // LocationParent are used to find its replacement.
                    var previousNode = SelectedNode;
                    InitJsonView();
                    if(previousNode != null) {
                        var path = previousNode.LocationParent;
                        // A top-level folder's parent is empty, which maps to the root as in
                        // CheckParentPath; so does a parent that is gone from the rebuilt tree.
                        if(path == string.Empty || !_nodesByPath.ContainsKey(path))
                            path = "/";
                        // The folder itself is reselected if it still exists, otherwise the chosen
                        // parent or the root; with no previous selection the tree is rebuilt and
                        // the file list is left as it was.
                        if(_nodesByPath.ContainsKey(previousNode.Location)) {
                            OnSelectedNodeWork(_nodesByPath[previousNode.Location]);
                        } else {
                            OnSelectedNodeWork(_nodesByPath[path]);
                        }
                    }
                    break;
                case 1:
                    ListItemsFlat = _ListItems;
                    break;
            }
        }

        #region Property's

        private CFile _SelectedItem;
        private Visibility _SelectedFileWarning;
        private string _SelectedFileLenght;
        private List<CFile> _ListItems;
        private List<CFile> _ListItemsFlat;
        private List<CFile> _ListItemsWithPath;
        private JsonTVNode _SelectedNode;
        private int _SelectedTabIndex;

        /// <summary>
        /// Every assignment reloads, even to the same index, so switching tabs always refetches the
        /// files.
        /// </summary>
        public int SelectedTabIndex {
            get => _SelectedTabIndex;
            set {
                _SelectedTabIndex = value;
                ReloadView();
                OnPropertyChanged(nameof(SelectedTabIndex));
            }
        }

        public List<CFile> ListItemsFlat {
            get => _ListItemsFlat;
            set {
                _ListItemsFlat = value;
                OnPropertyChanged(nameof(ListItemsFlat));
            }
        }

        /// <summary>
        /// Holds only the root node; InitJsonView replaces the whole collection on each rebuild, so
        /// the bound tree gets a new collection rather than changed items.
        /// </summary>
        public ObservableCollection<NodeVm> NodeAvailable {
            get => m_Nodes;
            set {
                m_Nodes = value;
                OnPropertyChanged(nameof(NodeAvailable));
            }
        }

        public List<CFile> ListItemsWithPath {
            get => _ListItemsWithPath;
            set {
                _ListItemsWithPath = value;
                OnPropertyChanged(nameof(ListItemsWithPath));
            }
        }

        /// <summary>
        /// The given item is used only for its Id: the record is fetched again, so the size text
        /// reflects the stored Data even if the list entry is stale. A null value leaves the
        /// current item and only notifies; a fetch that returns null clears the size text.
        /// </summary>
        public CFile SelectedItem {
            get => _SelectedItem;
            set {
                if(value is not null) {
                    SelectedFileWarning = Visibility.Hidden;
                    _SelectedItem = _serviceFiles.GetItemById<CFile>(value.Id);

                    if(_SelectedItem is null)
                        SelectedFileLenght = string.Empty;
                    else {
                        Visibility vis = Visibility.Hidden;
                        // 500 is passed to the helper as in the file dialog; the helper writes the
                        // warning visibility into vis, which is then applied through the notifying
                        // setter.
                        SelectedFileLenght = CHelpers.GetFileSizeVisibility(_SelectedItem.Data, ref vis, 500);
                        SelectedFileWarning = vis;
                    }

                }

                OnPropertyChanged(nameof(SelectedItem));
            }
        }

        public string SelectedFileLenght {
            get => _SelectedFileLenght;
            set {
                _SelectedFileLenght = value;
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

        /// <summary>
        /// Looks the node up by its Location, so the value must be non-null and belong to the
        /// current tree. The handler is detached while IsSelected is set, so any OnSelectedNode
        /// raised by that does not reach OnSelectedNodeWork; it is attached again afterwards.
        /// </summary>
        public JsonTVNode SelectedNode {
            get => _SelectedNode;
            set {
                _SelectedNode = value;
                _nodesByPath[_SelectedNode.Location].OnSelectedNode -= OnSelectedNodeWork;
                _nodesByPath[_SelectedNode.Location].IsSelected = true;
                _nodesByPath[_SelectedNode.Location].OnSelectedNode += OnSelectedNodeWork;
                OnPropertyChanged(nameof(SelectedNode));
            }
        }

        #endregion

        #region nodeMetods

        /// <summary>
        /// Null until the first tree build and replaced on each one; the SelectedNode setter and
        /// ReloadView index it by Location.
        /// </summary>
        private Dictionary<string, JsonTVNode> _nodesByPath = null;

        /// <summary>
        /// The root "/" is created first, since CheckParentPath attaches top-level folders under
        /// it. Count suffixes need every counted location to be present in _nodesByPath, or the
        /// indexer throws.
        /// </summary>
        private void InitJsonView() {
            JsonTVNode root = new JsonTVNode("/");
            root.OnSelectedNode += OnSelectedNodeWork;
            // The root stays: it refreshes and takes new folders and files, but is not renamed or
            // removed.
            root.EventMenuRefresh += OnEventMenuRefresh;
            root.EventMenuDirAdd += OnEventMenuDirAdd;
            root.EventMenuFilesAdd += OnEventMenuFilesAdd;
            root.Location = "/";
            _nodesByPath = new Dictionary<string, JsonTVNode>() { { "/", root } };

            foreach(var item in _ListItems) {
                CheckParentPath(item.Location);
            }

            // Each counted location gets its count appended, so a folder with 3 files gains the
            // suffix " (3)".
            foreach(var item in _serviceFiles.LocationsCounts()) {
                _nodesByPath[item.Key].Caption += $" ({item.Value})";
            }

            _nodesByPath["/"].IsExpanded = true;

            // Only the root goes into the bound collection; every other node hangs below it
            // through ChildNodes.
            NodeAvailable = new ObservableCollection<NodeVm>() { _nodesByPath["/"] };
        }

        /// <summary>
        /// Returns the node for path, creating it and any missing ancestors. For "/a/b/c" on a tree
        /// holding only the root, recursion adds the nodes for "/a/b/c", "/a/b" and "/a" to the map
        /// in that order. It then links "/a" under the root, "/a/b" under "/a" and "/a/b/c" under
        /// "/a/b".
        /// </summary>
        private JsonTVNode CheckParentPath(string path) {
            string[] segments = path.Split('/');

            if(_nodesByPath.ContainsKey(path)) {
                return _nodesByPath[path];
            }

            // A path ending in a slash, or an empty path, has an empty last segment, so its node
            // is named "unknown".
            string name = segments[segments.Length - 1];
            if(string.IsNullOrEmpty(name))
                name = "unknown";

            JsonTVNode newNode = new JsonTVNode(name);
            newNode.Location = path;
            newNode.OnSelectedNode += OnSelectedNodeWork;
            newNode.EventMenuRefresh += OnEventMenuRefresh;
            newNode.EventMenuDirAdd += OnEventMenuDirAdd;
            newNode.EventMenuDirRemove += OnEventMenuDirRemove;
            newNode.EventMenuDirRename += OnEventMenuDirRename;
            newNode.EventMenuFilesAdd += OnEventMenuFilesAdd;

            _nodesByPath.Add(path, newNode);
            JsonTVNode result = _nodesByPath[path];

            // For a top-level path such as "/a" the parent comes back empty and is mapped to the
            // root.
            string parentPath = GenNewParent(segments);
            if (parentPath == string.Empty)
                parentPath = "/";

            if(_nodesByPath.ContainsKey(parentPath)) {
                _nodesByPath[parentPath].ChildNodes.Add(newNode);
            } else {
                JsonTVNode parentNode = CheckParentPath(parentPath);
                if (parentNode != null)
                    parentNode.ChildNodes.Add(result);
            }

            // Every folder node starts expanded, so the tree is fully open after each rebuild.
            result.IsExpanded = true;
            return result;
        }

        /// <summary>
        /// Joins segments 1 through Length-2, each with a leading slash, skipping segment 0 (the
        /// part before a leading slash) and the last one: ["", "a", "b", "c"] gives "/a/b", and
        /// ["", "a"] gives an empty string.
        /// </summary>
        private string GenNewParent(string[] segments) {
            string result = string.Empty;
            for(int i = 1; i < segments.Length - 1; i++) {
                result += $"/{segments[i]}";
            }
            return result;
        }

        private ObservableCollection<NodeVm> m_Nodes;

        /// <summary>
        /// Selecting a node loads only the files at exactly that location and preselects the first
        /// one, or none if the folder is empty (the setter leaves a null in place, so the old
        /// selection is cleared here).
        /// </summary>
        private void OnSelectedNodeWork(NodeVm node) {
            SelectedNode = node as JsonTVNode;
            ListItemsWithPath = _serviceFiles.GetItemsWithLocation<CFile>(SelectedNode.Location);

            _SelectedItem = null;
            SelectedFileLenght = string.Empty;
            SelectedFileWarning = Visibility.Hidden;
            SelectedItem = ListItemsWithPath.FirstOrDefault();

            // IsSelected marks the first list entry; SelectedItem itself holds a freshly fetched
            // copy of that record, not the list entry.
            if (SelectedItem is not null) 
                ListItemsWithPath[0].IsSelected = true;
        }


        #region event's

        /// <summary>
        /// Reloads whichever tab is active.
        /// </summary>
        private void OnEventMenuRefresh(object sender, object e) {
            ReloadView();
        }

        private void OnEventMenuDirAdd(object sender, object e) {
            // The menu's node becomes the selected one, which the new folder goes under.
            OnSelectedNodeWork(sender as JsonTVNode);
            WinInputTextVm WinInput = new WinInputTextVm(TypeMsgVm.AddedDirectory);
            var wdm = new WindowsDialogManagerVm(WinInput);
            WinInput.OnCloseWithOk += OnCloseAddedDirectory;
            wdm.ShowModal();
        }

        private void OnCloseAddedDirectory(object sender, object e) {
            var newDir = (sender as WinInputTextVm).MessageText;
            // Empty input adds nothing and skips the reload.
            if (!string.IsNullOrEmpty(newDir)) {
                // The root "/" is handed on as empty, so a top-level folder is "/name".
                _serviceFiles.AddedDirectory(SelectedNode.Location == "/" ? string.Empty : SelectedNode.Location, newDir);
                ReloadView();
            }
        }

        /// <summary>
        /// Two confirmations guard the removal: one when the folder has sub-folders, and one, with
        /// the count, when it directly holds files. Declining either cancels; a folder with neither
        /// is removed without asking, and the tree is rebuilt after DeleteDirectory.
        /// </summary>
        private void OnEventMenuDirRemove(object sender, object e) {
            bool result = true;
            JsonTVNode node = sender as JsonTVNode;
            if(node.ChildNodes.Items.Count > 0) {
                if(MessageBox.Show($"Вы действительно хотите удалить директорию '{node.Location}' \n и все поддериктории с файлами. \n ", "Предупреждение", MessageBoxButton.OKCancel, MessageBoxImage.Warning) != MessageBoxResult.OK)
                    result = false;
            }

            if(result) { 
                // Only files at exactly this location are counted; files in sub-folders fall under
                // the first prompt.
                var lstFiles = _serviceFiles.GetItemsWithLocation<CFile>(node.Location);
                if(lstFiles.Count > 0)
                {
                    if (MessageBox.Show($"Вы действительно хотите удалить директорию '{node.Location}' \n в которой находится '{lstFiles.Count}' файлов. \n " +
                        $"Эти файлы будут удалены?", "Предупреждение", MessageBoxButton.OKCancel, MessageBoxImage.Warning) != MessageBoxResult.OK)
                        result = false;
                }
            }

            if(result) {
                _serviceFiles.DeleteDirectory(node.Location);
                ReloadView();
            }
        }

        private void OnEventMenuDirRename(object sender, object e) {
            JsonTVNode node = sender as JsonTVNode;
            OnSelectedNodeWork(node);
            WinInputTextVm WinInput = new WinInputTextVm(TypeMsgVm.RenameDirectory);
            var wdm = new WindowsDialogManagerVm(WinInput);
            WinInput.OnCloseWithOk += OnCloseRenameDirectory;
            // The input starts with the current name, so OnCloseRenameDirectory detects an
            // unchanged confirm and makes no call.
            WinInput.MessageText = node.Name;
            wdm.ShowModal();
        }

        /// <summary>
        /// Renames SelectedNode, which the rename menu made the node it was opened on.
        /// </summary>
        private void OnCloseRenameDirectory(object sender, object e) {
            var newDir = (sender as WinInputTextVm).MessageText;
            if (newDir != SelectedNode.Name) {
                // After the reload, the old Location is gone from the tree if the rename took
                // effect, so ReloadView selects the folder's parent or the root instead.
                _serviceFiles.RenameDirectory(SelectedNode.Location, newDir);
                ReloadView();
            }
        }

        /// <summary>
        /// Selects the menu's node, adds an empty file record there through ItemAddCommand, then
        /// rewrites the node's caption from the reloaded file list.
        /// </summary>
        private void OnEventMenuFilesAdd(object sender, object e) {
            OnSelectedNodeWork(sender as JsonTVNode);
            ItemAddCommand.Execute(null);
            SelectedNodeRefreshText();
        }

        private void SelectedNodeRefreshText() {
            // The caption is rebuilt from Name and the listed files, for example Name docs with 4
            // files gives docs (4); it must run after ListItemsWithPath is reloaded or the count
            // is stale.
            SelectedNode.Caption = $"{SelectedNode.Name} ({ListItemsWithPath.Count})";
        }

        #endregion

        #endregion

        #region COMMAND OpenEditDialog

        private System.Windows.Input.ICommand _mOpenEditDialog;

        /// <summary>
        /// Opens FileItemVm modally for the selected file; that dialog raises OnCloseWithOk only
        /// after a successful update, so OnCloseEditfile runs only on a saved edit.
        /// </summary>
        public System.Windows.Input.ICommand OpenEditDialog {
            get {
                if(_mOpenEditDialog == null)
                    _mOpenEditDialog = new CoreWpf.Commands.DelegateCommand<object>(OkExecute, OkCanExecute);
                return _mOpenEditDialog;
            }
        }

        private bool OkCanExecute(object obj) {
            return true;
        }

        private void OkExecute(object obj) {
            if(_SelectedItem is not null) {

                FileItemVm WinEdit = new FileItemVm(_SelectedItem.Id);
                var wdm = new WindowsDialogManagerVm(WinEdit);
                WinEdit.OnCloseWithOk += OnCloseEditfile;
                wdm.ShowModal();
            }
        }

        private void OnCloseEditfile(object sender, object e) {
            // Refetches all files and reselects the edited one by Id, so the size text and warning
            // come from the saved data. The tree and folder list are not rebuilt, and if the Id is
            // no longer present the selection stays as it was.
            int selectedId = SelectedItem.Id;

            _ListItems = _serviceFiles.GetItems<CFile>();

            foreach(var item in _ListItems) {
                if(item.Id == selectedId) {
                    SelectedItem = item;
                    return;
                }
            }
        }

        #endregion

        #region COMMAND ItemAddCommand

        private System.Windows.Input.ICommand _mItemAdd;

        public System.Windows.Input.ICommand ItemAddCommand {
            get {
                if(_mItemAdd == null)
                    _mItemAdd = new CoreWpf.Commands.DelegateCommand<object>(ItemAddExecute, ItemAddCanExecute);
                return _mItemAdd;
            }
        }

        private bool ItemAddCanExecute(object obj) {
            return true;
        }

        /// <summary>
        /// Needs a folder selected and stores a blank CFile at its Location; on success the
        /// folder's files are reloaded and the first one selected. The caption count is left as is;
        /// the files-add menu refreshes it afterwards.
        /// </summary>
        private void ItemAddExecute(object obj) {
            if(SelectedNode is null) {
                MessageBox.Show("Выберите каталог в который хотите добавить файл!", "ошибка", MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }
            
            CFile newFile = new CFile();
            newFile.Location = SelectedNode.Location;
            
            if (_serviceFiles.AddNewItem(newFile)) 
                OnSelectedNodeWork(SelectedNode);
            
        }
        #endregion

        #region COMMAND ItemDeleteCommand

        private System.Windows.Input.ICommand _mItemDelete;

        public System.Windows.Input.ICommand ItemDeleteCommand {
            get {
                if(_mItemDelete == null)
                    _mItemDelete = new CoreWpf.Commands.DelegateCommand<object>(ItemDeleteExecute, ItemDeleteCanExecute);
                return _mItemDelete;
            }
        }

        private bool ItemDeleteCanExecute(object obj) {
            return true;
        }

        private void ItemDeleteExecute(object obj) {
            if(SelectedNode == null || SelectedItem == null) {
                MessageBox.Show("Выберите файл, для удаления!", "ошибка", MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }

            string name = SelectedItem.Name;

            // Deletes by Id after confirming by name; on success the folder list and its count
            // caption are reloaded.
            if(MessageBox.Show($"Вы действительно хотите удалить файл '{name}'?", "предупреждение", MessageBoxButton.OKCancel, MessageBoxImage.Warning) != MessageBoxResult.OK) 
                return;
            
            if(_serviceFiles.DeleteItem(SelectedItem.Id)) {
                OnSelectedNodeWork(SelectedNode);
                SelectedNodeRefreshText();
            }
        }

        #endregion

        #region COMMAND ItemEditCommand

        private System.Windows.Input.ICommand _mItemEdit;

        public System.Windows.Input.ICommand ItemEditCommand {
            get {
                if(_mItemEdit == null)
                    _mItemEdit = new CoreWpf.Commands.DelegateCommand<object>(ItemEditExecute, ItemEditCanExecute);
                return _mItemEdit;
            }
        }

        private bool ItemEditCanExecute(object obj) {
            return true;
        }

        private void ItemEditExecute(object obj) {
            // Delegates to OpenEditDialog, so both commands behave alike.
            OpenEditDialog.Execute(null);
        }
        #endregion

        #region COMMAND ItemCopyCommand

        private System.Windows.Input.ICommand _mItemCopy;

        public System.Windows.Input.ICommand ItemCopyCommand
        {
            get
            {
                if (_mItemCopy == null)
                    _mItemCopy = new CoreWpf.Commands.DelegateCommand<object>(ItemCopyExecute, ItemCopyCanExecute);
                return _mItemCopy;
            }
        }

        private bool ItemCopyCanExecute(object obj)
        {
            return true;
        }

        private void ItemCopyExecute(object obj)
        {
            if (SelectedNode == null || SelectedItem == null)
            {
                MessageBox.Show("Выберите файл который хотите скопировать!", "ошибка", MessageBoxButton.OK, MessageBoxImage.Hand);
                return;
            }

            CFile newFile = new CFile();
            // Only Id and Name are handed to CopyItem; on success the folder list is reloaded, but
            // unlike delete, the caption count is not.
            newFile.Id = SelectedItem.Id;
            newFile.Name = SelectedItem.Name;

            if (_serviceFiles.CopyItem(newFile))
                OnSelectedNodeWork(SelectedNode);
        }
        #endregion
    }
}
