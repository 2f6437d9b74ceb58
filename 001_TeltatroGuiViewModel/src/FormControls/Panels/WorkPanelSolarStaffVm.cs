/*
 * Shows the catalog entries read from CPoolCatalogs and opens an edit dialog for the selected one;
 * it has no add or delete. Unlike the products and sales panels, closing the dialog with OK
 * rereads the list and selects the same entry again by Id instead of clearing the selection.
 */
using System.Collections.Generic;
using System.Windows.Input;
using CoreWpf.Commands;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using Teltatro.Pool.DBPool;
using Teltatro.Gui.ViewModel.Dialogs;
using Teltatro.Gui.ViewModel.Windows;
using Teltatro.Shared;

namespace Teltatro.Gui.ViewModel.FormControls.Panels
{
    public class WorkPanelSolarStaffVm : WorkPanelVm
    {
        private CPoolCatalogs               _serviceCatalog = new CPoolCatalogs();
        private List<CCatalog>?             _ListItems;
        private CCatalog?                   _SelectedItem;
        public WorkPanelSolarStaffVm(WorkManagementVm parentContent) : base(parentContent)
        {
        }

        /// <summary>
        /// Reloads the list and clears the selection through the properties, so the view is
        /// notified of both.
        /// </summary>
        public override void ViewContentInitialize(NodeVm node)
        {
            // Initialization reads through a new local pool, while the refresh after editing uses
            // the _serviceCatalog field.
            CPoolCatalogs   serviceCatalog  = new CPoolCatalogs();
            ListItems                       = serviceCatalog.GetItems<CCatalog>();
            SelectedItem                    = null;
        }

        public List<CCatalog>? ListItems
        {
            get { return _ListItems; }
            set
            {
                _ListItems                  = value;
                OnPropertyChanged("ListItems");
            }
        }

        public CCatalog? SelectedItem
        {
            get { return _SelectedItem; }
            set
            {
                _SelectedItem               = value;
                OnPropertyChanged("SelectedItem");
            }
        }

        private DelegateCommand<object>? _mOpenEditDialog;
        public ICommand? OpenEditDialog
        {
            get 
            {
                return _mOpenEditDialog ??= new DelegateCommand<object>(OkExecute, OkCanExecute);
            }
        }

        bool OkCanExecute(object obj)
        {
            return true;
        }

        void OkExecute(object obj)
        {
            if (SelectedItem != null)
            {
                var catalogItem             = new CatalogItemVm(SelectedItem.Id);
                var windowCatalogItem       = new WindowsDialogManagerVm(catalogItem);
                // The handler is attached before the modal dialog is shown, so the reselecting
                // refresh runs when it closes with OK.
                catalogItem.OnCloseWithOk   += OnCloseEdit;
                windowCatalogItem.ShowModal();
            }
        }

        void OnCloseEdit(object? sender, object? e)
        {
            // The Id is taken before the list is replaced, since the old SelectedItem object is
            // not an element of the new list. The ! relies on OkExecute opening the dialog only
            // when something is selected.
            int selectFindId                = SelectedItem!.Id;
            ListItems                       = _serviceCatalog.GetItems<CCatalog>();
            // Example: with Id 7 selected, the reread list is scanned and its entry with Id 7
            // becomes the selection. If no entry has that Id, SelectedItem keeps the old object.
            foreach (var selectItem in ListItems)
            {
                if (selectItem.Id == selectFindId)
                {
                    SelectedItem            = selectItem;
                    break;
                }
            }
        }
    }
}
