/*
 * Backs a text-input dialog for naming a directory. The constructor picks the icon path and prompt
 * for the requested case, and MessageText holds whatever text is set through it.
 */
using System.Windows;
using Teltatro.Gui.ViewModel.MsgBoxs;

namespace Teltatro.Gui.ViewModel.Dialogs.MsgBoxs
{
    public class WinInputTextVm : MsgVm
    {
        #region Fields

        private string _mMessageImage;
        private string _mMessageLabel;
        private string _mMessageText;

        #endregion Fields

        #region Constructors

        public WinInputTextVm(TypeMsgVm typ)
        {
            // Only RenameDirectory and AddedDirectory are handled. Each uses the question icon and
            // a prompt asking for the new name or the new folder's name. Any other TypeMsgVm
            // leaves both image and label null.
            switch (typ)
            {
                case TypeMsgVm.RenameDirectory:
                    MessageImage = @"/Resources/Messages/question.png";
                    MessageLabel = "Введите новое название папки";
                    break;

                case TypeMsgVm.AddedDirectory:
                    MessageImage = @"/Resources/Messages/question.png";
                    MessageLabel = "Введите название новой папки";
                    break;
            }
        }

        #endregion Constructors

        #region  Properties

        public string MessageImage
        {
            get => _mMessageImage;
            set
            {
                _mMessageImage = value;
                OnPropertyChanged("MessageImage");
            }
        }

        public string MessageLabel
        {
            get => _mMessageLabel;
            set
            {
                _mMessageLabel = value;
                OnPropertyChanged("MessageLabel");
            }
        }

        /// <summary>
        /// Starts null rather than empty; it is the only property the constructor leaves untouched.
        /// </summary>
        public string MessageText
        {
            get => _mMessageText;
            set
            {
                _mMessageText = value;
                OnPropertyChanged("MessageText");
            }
        }

        #endregion  Properties
    }
}
