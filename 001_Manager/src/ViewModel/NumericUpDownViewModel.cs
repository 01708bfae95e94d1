/*
 * Holds the value of a spin box as both an integer and its text, and keeps the two in step. Up and
 * Down change the value by one, and text typed into the box is parsed back into the value.
 */
using Core.ViewModel;
using System;

namespace Manager.ViewModel
{

    /// <summary>
    /// View model to handle user actions in numeric control
    /// </summary>
    public class NumericUpDownViewModel : ViewModelBase
    {

        #region Fields

        private string _numberText = "0";
        private int _numvalue;
        #endregion

        #region Properties

        public string NumberText
        {
            get { return _numberText; }
            set
            {
                _numberText = value;
                OnPropertyChanged("NumberText");
            }
        }

        public int NumValue
        {
            get { return _numvalue; }
            // Setting the value rewrites NumberText, which raises that property's change
            // notification; NumValue itself raises none.
            set
            {
                _numvalue = value;
                NumberText = value.ToString();
            }
        }
        #endregion
        private RelayCommand _upCommand;
        public System.Windows.Input.ICommand UpCommand
        {
            get
            {
                return _upCommand ?? (_upCommand = new RelayCommand(obj =>
                {
                    if (obj != null)
                    {
                        NumValue++;
                    }
                }));
            }
        }
        private RelayCommand _textBoxTextChangedCommand;
        public System.Windows.Input.ICommand TextBoxTextChangedCommand
        {
            get
            {
                return _textBoxTextChangedCommand ?? (_textBoxTextChangedCommand = new RelayCommand(obj =>
                {
                    NumberTextChanged();
                }));
            }
        }
        private RelayCommand _downCommand;
        public System.Windows.Input.ICommand DownCommand
        {
            get
            {
                return _downCommand ?? (_downCommand = new RelayCommand(obj =>
                {
                    // Down stops at 0, so the buttons never make the value negative, though typed
                    // text such as "-3" can.
                    if (obj != null && NumValue > 0)
                    {
                        NumValue--;
                    }
                }));
            }
        }

        private void NumberTextChanged()
        {
            try
            {
                // TryParse writes straight into the field, bypassing the setter, and sets 0 on
                // failure, so "abc" leaves NumberText as typed with NumValue 0. On success the
                // text is normalized, so " 07" becomes "7".
                if (int.TryParse(NumberText, out _numvalue))
                {
                    NumberText = NumValue.ToString();
                }
            }
            catch (Exception ex)
            {
                ErrorLogger.Instance().WriteError(Guid.Empty, "NumericUpDownViewModel", "NumberTextChanged", new string[] { ex.Message });
            }
        }
    }
}
