/*
 * Holds the state of a progress popup: a circular indicator view model chosen by style, plus an
 * optional text line showing a label with the current and maximum counts. TextProgressVisibility
 * and TextProgress are computed from the stored maximum, value and label, and their setters only
 * raise PropertyChanged. The count and label setters notify only their own names. Callers
 * therefore write TextProgress and TextProgressVisibility after changing the counts, so that
 * bindings refresh.
 */
using System;
using System.Diagnostics;
using System.Windows;
using Teltatro.Gui.ViewModel.FormControls;
using Daldevik.ClrServer.Loging;

namespace Teltatro.Gui.ViewModel.Dialogs.Progress
{
    public class PupUpProgressVm : SteuerElementBase
    {
        #region Declarations

        public enum ETProgressType
        {
            Solid = 0,
            Dotted = 1,
        }

        #endregion Declarations

        #region Fields

        /// <summary>
        /// Readonly and set only by the typed constructor. The parameterless constructor leaves it
        /// at Solid, the enum's zero value.
        /// </summary>
        private readonly ETProgressType _mProgressType;
        private CircleProgressVm _mProgressCircleViewModel;
        private int _textProgressMax;
        private int _textProgressValue;
        private string _textProgressText;

        #endregion Fields

        #region Constructors

        [DebuggerNonUserCode]
        public PupUpProgressVm()
        {
            // Unlike the typed constructor, this one starts with a maximum of 100, so the text
            // line counts as visible.
            ProgressCircleViewModel = new CircleProgressSolidVm();
            TextProgressMax = 100;
            TextProgressValue = 0;
            TextProgressVisibility = Visibility.Visible;
            TextProgress = string.Empty;
            TextProgressText = string.Empty;
        }

        public PupUpProgressVm(ETProgressType type)
        {
            try
            {
                _mProgressType = type;

                // A value outside the two named members, such as (ETProgressType)5, reaches
                // default and leaves no indicator.
                switch (_mProgressType)
                {
                    case ETProgressType.Solid:
                        ProgressCircleViewModel = new CircleProgressSolidVm();
                        break;

                    case ETProgressType.Dotted:
                        ProgressCircleViewModel = new CircleProgressDottedVm();
                        break;

                    default:
                        ProgressCircleViewModel = null;
                        break;
                }

                TextProgressMax = 0;
                TextProgressValue = 0;
                TextProgressVisibility = Visibility.Hidden;
                TextProgress = string.Empty;
                TextProgressText = string.Empty;
            }
            catch (Exception ex)
            {
                // An exception from building the indicator or setting the properties goes to
                // Loger.OnAppError instead of propagating from here. Assignments made before the
                // failure keep their values.
                Loger.OnAppError(ex);
            }
        }

        #endregion Constructors

        #region  Properties

        public CircleProgressVm ProgressCircleViewModel
        {
            get => _mProgressCircleViewModel;
            set
            {
                _mProgressCircleViewModel = value;
                OnPropertyChanged("ProgressCircleViewModel");
            }
        }

        public Visibility TextProgressVisibility
        {
            get
            {
                // Visible only for a positive maximum: 100 shows the line, while 0 or a negative
                // value hides it. The value passed to the setter is ignored.
                if (_textProgressMax > 0)
                {
                    return Visibility.Visible;
                }
                else
                {
                    return Visibility.Hidden;
                }
            }
            set => OnPropertyChanged("TextProgressVisibility");
        }

        public string TextProgress
        {
            get
            {
                // Without a label the line is empty. Otherwise the label, value and maximum are
                // joined: label Copying, value 3 and max 10 give Copying 3 of 10.
                if (string.IsNullOrEmpty(_textProgressText))
                {
                    return string.Empty;
                }
                else
                {
                    return string.Format("{0} {1} of {2}", _textProgressText, _textProgressValue, _textProgressMax);
                }
            }
            set => OnPropertyChanged("TextProgress");
        }

        public int TextProgressMax
        {
            get => _textProgressMax;
            set
            {
                _textProgressMax = value;
                OnPropertyChanged("TextProgressMax");
            }
        }

        public int TextProgressValue
        {
            get => _textProgressValue;
            set
            {
                _textProgressValue = value;
                OnPropertyChanged("TextProgressValue");
            }
        }

        public string TextProgressText
        {
            get => _textProgressText;
            set
            {
                _textProgressText = value;
                OnPropertyChanged("TextProgressText");
            }
        }

        #endregion  Properties
    }
}
