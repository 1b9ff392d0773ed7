/*
 * Runs find-first, next, previous and last over a fixed array of parameter controls. Each
 * control's search text is tested against a substring filter, and focus moves to the hit. The
 * current position is not stored; it is found on each call by asking which control has focus, so a
 * search continues from wherever the user is. Both directions wrap around the array. The static
 * key handler maps Ctrl+F, Ctrl+F3 and Shift+F3 to the dialog and to next or previous search.
 */
using System;
using System.Windows.Forms;
using Ixmetia.Common.Localization;

namespace Ixmetia.DTMKit.Controls.Parameter
{
    public class ParameterSearch
    {
        #region private class members
        /// <summary>
        /// The array order is the search order; ListControl passes its controls in display order.
        /// </summary>
        private ParameterControl[] mParameterControls;

        /// <summary>
        /// An empty filter matches every control, since IndexOf finds an empty string at position
        /// 0.
        /// </summary>
        private string mFilter = "";
        private bool mIgnoreCase = true;
        #endregion

        #region public properties, methods and events
        public ParameterSearch(ParameterControl[] parameterControls)
        {
            this.mParameterControls = parameterControls;
        }

        public string Filter
        {
            get { return this.mFilter; }
            set { this.mFilter = value; }
        }

        public bool IgnoreCase
        {
            get { return this.mIgnoreCase; }
            set { this.mIgnoreCase = value; }
        }
        #endregion

        #region public methods
        public bool SearchFirst()
        {
            // Starts forward from index 0, so index 1 is tested first and index 0 last.
            return this.Search(this.mFilter, this.mIgnoreCase, 0, true);
        }

        public bool SearchPrevious()
        {
            // Falls back to SearchFirst when no control has focus.
            int currentIndex = this.CurrentParameterControlIndex;
            if (currentIndex == -1)
            {
                return this.SearchFirst();
            }
            else
            {
                return this.Search(this.mFilter, this.mIgnoreCase, currentIndex, false);
            }
        }

        public bool SearchNext()
        {
            // Falls back to SearchFirst when no control has focus.
            int currentIndex = this.CurrentParameterControlIndex;
            if (currentIndex == -1)
            {
                return this.SearchFirst();
            }
            else
            {
                return this.Search(this.mFilter, this.mIgnoreCase, currentIndex, true);
            }
        }
        
        public bool SearchLast()
        {
            // Starts backward from the last index, so the second-to-last control is tested first
            // and the last one last; an empty array passes -1, and the search returns false.
            return this.Search(this.mFilter, this.mIgnoreCase, this.mParameterControls.Length - 1, false);
        }

        public void SelectCurrent()
        {
            // Focuses the focused control again, or the first control when none has focus; does
            // nothing for an empty array.
            int index = this.CurrentParameterControlIndex;

            if (index == -1)
            {
                if (this.mParameterControls.Length > 0)
                {
                    this.SetSearchFocus(this.mParameterControls[0]);
                }
            }
            else
            {
                this.SetSearchFocus(this.mParameterControls[index]);
            }
        }
        #endregion


        #region private methods
        /// <summary>
        /// In case-insensitive mode both strings are upper-cased before a culture-sensitive IndexOf
        /// substring test.
        /// </summary>
        private bool Match(string searchText, string filter, bool ignoreCase)
        {
            if (ignoreCase)
            {
                searchText = searchText.ToUpper();
                filter = filter.ToUpper();
            }

            return (searchText.IndexOf(filter) != -1);
        }

        private bool Search(string filter, bool ignoreCase, int currentIndex, bool searchDirectionForward)
        {
            // Returns false for an empty array or a negative start. Otherwise it scans away from
            // currentIndex to the array end, then wraps and comes back to currentIndex inclusive,
            // so the current control is tested last. With 5 controls, current 3 and forward, the
            // order is 4, 0, 1, 2, 3.
            if ((this.mParameterControls.Length > 0) && (currentIndex >= 0))
            {
                ParameterControl parControl = null;
                if (searchDirectionForward)
                {
                    for (int index = (currentIndex + 1); index < this.mParameterControls.Length; index++)
                    {
                        parControl = this.mParameterControls[index];

                        if (this.Match(parControl.ParameterSearchText, filter, ignoreCase))
                        {
                            this.SetSearchFocus(parControl);
                            return true;
                        }
                    }

                    for (int index = 0; index <= currentIndex; index++)
                    {
                        parControl = this.mParameterControls[index];

                        if (this.Match(parControl.ParameterSearchText, filter, ignoreCase))
                        {
                            this.SetSearchFocus(parControl);
                            return true;
                        }
                    }
                }
                else
                {
                    // Backward with 5 controls and current 1, the order is 0, then 4, 3, 2, 1.
                    for (int index = (currentIndex - 1); index >= 0; index--)
                    {
                        parControl = this.mParameterControls[index];

                        if (this.Match(parControl.ParameterSearchText, filter, ignoreCase))
                        {
                            this.SetSearchFocus(parControl);
                            return true;
                        }
                    }

                    for (int index = (this.mParameterControls.Length - 1); index >= currentIndex; index--)
                    {
                        parControl = this.mParameterControls[index];

                        if (this.Match(parControl.ParameterSearchText, filter, ignoreCase))
                        {
                            this.SetSearchFocus(parControl);
                            return true;
                        }
                    }
                }
            }

            return false;
        }


        private int CurrentParameterControlIndex
        {
            get 
            {
                // Linear scan for the first focused control; -1 when none has focus.
                if (this.mParameterControls.Length > 0)
                {
                    for (int index = 0; index < this.mParameterControls.Length; index++)
                    {
                        if (SpecialControlFunctions.IsFocused(this.mParameterControls[index]))
                        {
                            return index;
                        }
                    }
                }

                return -1; 
            }
        }

        private bool SetSearchFocus(ParameterControl parameterControl)
        {
            // Marks the control as the search hit before focusing it, and returns whether Focus
            // succeeded.
            parameterControl.HasSearchFocus = true;
            
            return parameterControl.Focus();
        }
        #endregion


        #region static methods
        public static bool ProcessPressedParameterSearchKeys(Keys keyData, ParameterSearch currentParameterSearch, ref ParameterSearchDialog parameterSearchDialog)
        {
            // Ctrl+F creates the dialog once through the ref parameter and afterwards reuses it,
            // pointed at the current search. Ctrl+F3 searches next and Shift+F3 previous. Only
            // Ctrl+F3 returns true; every other key, including Ctrl+F and Shift+F3, returns false.
            switch (keyData)
            {
                case (Keys.Control | Keys.F):
                    if (parameterSearchDialog == null)
                    {
                        parameterSearchDialog = new ParameterSearchDialog(currentParameterSearch);
                    }
                    else
                    {
                        parameterSearchDialog.CurrentParameterSearch = currentParameterSearch;
                    }

                    parameterSearchDialog.Show();
                    break;

                case (Keys.Control | Keys.F3):
                    if (currentParameterSearch != null)
                    {
                        currentParameterSearch.SearchNext();
                    }
                    
                    return true;

                case (Keys.Shift | Keys.F3):
                    if (currentParameterSearch != null)
                    {
                        currentParameterSearch.SearchPrevious();
                    }
                    
                    break;
            }

            return false;
        }
        #endregion
    }
}
