/*
 * Tree node view model that turns context-menu commands into events. Each of the five commands
 * (refresh, add, remove and rename directory, add files) is created on first read and can always
 * execute. When run, it only raises its matching event, with this node as sender and the command
 * parameter as argument. The node itself does no work; all work is left to the subscribers.
 * Location holds a slash-separated path, and LocationParent derives the parent path from it.
 */
using CoreWpf.Commands;
using Teltatro.Gui.ViewModel.NetTreeView.View;
using System;
using System.Windows.Input;

namespace Teltatro.Gui.ViewModel.Helpers
{
    public class JsonTVNode : NodeVm
    {
        private DelegateCommand<object> _mRMenuRefreshCommand;
        private DelegateCommand<object> _mRMenuDirAddCommand;
        private DelegateCommand<object> _mRMenuDirRemoveCommand;
        private DelegateCommand<object> _mRMenuDirRenameCommand;
        private DelegateCommand<object> _mRMenuFilesAddCommand;

        public event EventHandler<object> EventMenuRefresh;
        public event EventHandler<object> EventMenuDirAdd;
        public event EventHandler<object> EventMenuDirRemove;
        public event EventHandler<object> EventMenuDirRename;
        public event EventHandler<object> EventMenuFilesAdd;

        public String LocationParent
        {
            get
            {
                // Drops the last '/' segment. "root/a/b" splits into three parts, resizing to two
                // gives "root/a", and "a/b/" gives "a/b". A Location with no '/' gives an empty
                // string. Location must be set before this is read.
                string[] arr = Location.Split('/');
                Array.Resize(ref arr, arr.Length - 1);
                return string.Join("/", arr);
            }
        }

        /// <summary>
        /// Caption and Name both start as the given text, and every node of this type gets the same
        /// icon.
        /// </summary>
        public JsonTVNode(String caption)
        {
            this.Icon = CoreWpf.Converters.EPanelType.UserList;
            Caption = caption;
            Name = caption;
        }

        public String Location { get; set; }


        //-------- Context Menu ---------
        public ICommand RMenuRefreshCommand
        {
            get
            {
                if (_mRMenuRefreshCommand == null)
                {
                    // Built once and cached; the parameter from the binding is forwarded unchanged
                    // to the subscribers.
                    _mRMenuRefreshCommand = new DelegateCommand<object>(this.OnRefreshChanged, this.RefreshCanExecute);
                }
                return _mRMenuRefreshCommand;
            }
        }

        private bool RefreshCanExecute(object obj)
        {
            return true;
        }

        protected void OnRefreshChanged(object obj)
        {
            // With no subscribers attached, running the command does nothing.
            this.EventMenuRefresh?.Invoke(this, obj);
        }

        public ICommand RMenuDirAddCommand
        {
            get
            {
                if (_mRMenuDirAddCommand == null)
                {
                    _mRMenuDirAddCommand = new DelegateCommand<object>(this.OnDirAddChanged, this.DirAddCanExecute);
                }
                return _mRMenuDirAddCommand;
            }
        }

        private bool DirAddCanExecute(object obj)
        {
            return true;
        }

        protected void OnDirAddChanged(object obj)
        {
            this.EventMenuDirAdd?.Invoke(this, obj);
        }

        public ICommand RMenuDirRemoveCommand
        {
            get
            {
                if (_mRMenuDirRemoveCommand == null)
                {
                    _mRMenuDirRemoveCommand = new DelegateCommand<object>(this.OnDirRemoveChanged, this.DirRemoveCanExecute);
                }
                return _mRMenuDirRemoveCommand;
            }
        }

        private bool DirRemoveCanExecute(object obj)
        {
            return true;
        }

        protected void OnDirRemoveChanged(object obj)
        {
            // Only the event is raised; detaching the node from any collection is up to the
            // handler.
            this.EventMenuDirRemove?.Invoke(this, obj);
        }

        public ICommand RMenuDirRenameCommand
        {
            get
            {
                if (_mRMenuDirRenameCommand == null)
                {
                    _mRMenuDirRenameCommand = new DelegateCommand<object>(this.OnDirRenameChanged, this.DirRenameCanExecute);
                }
                return _mRMenuDirRenameCommand;
            }
        }

        private bool DirRenameCanExecute(object obj)
        {
            return true;
        }

        protected void OnDirRenameChanged(object obj)
        {
            this.EventMenuDirRename?.Invoke(this, obj);
        }

        public ICommand RMenuFilesAddCommand
        {
            get
            {
                if (_mRMenuFilesAddCommand == null)
                {
                    _mRMenuFilesAddCommand = new DelegateCommand<object>(this.OnFilesAddChanged, this.FilesAddCanExecute);
                }
                return _mRMenuFilesAddCommand;
            }
        }

        private bool FilesAddCanExecute(object obj)
        {
            return true;
        }

        protected void OnFilesAddChanged(object obj)
        {
            this.EventMenuFilesAdd?.Invoke(this, obj);
        }



    }


}
