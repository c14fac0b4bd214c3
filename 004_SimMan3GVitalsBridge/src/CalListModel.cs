/*
 * Keeps an ordered list of calibration names with a selected index. The constructor puts the
 * default name at index 0 and the "(New Calibration)" sentinel last, and add inserts custom names
 * between them. remove, clear and the selection setter adjust the index.
 */
using System;
using System.Collections.Generic;

namespace SimMan3GVitalsBridge
{
    public class CalListModel
    {
        private string defaultCalName;
        private string newCalName = "(New Calibration)";
        private List<string> calList = new List<string>();
        /// <summary>
        /// Index into calList; it is -1 only until the constructor sets it to 0.
        /// </summary>
        private int selected = -1;

        public CalListModel(string defaultCalName)
        {
            this.defaultCalName = defaultCalName;
            calList.Add(this.defaultCalName);
            calList.Add(newCalName);
            this.selected = 0;
        }

        public void add(string calName, bool setSelected = false)
        {
            try
            {
                // This is the sentinel's position, so the new name goes just before it and the
                // sentinel stays last; with [Default, A, New] the name lands at index 2.
                int ii = this.calList.Count - 1;
                calList.Insert(ii, calName);
                if (setSelected) { this.selected = ii; }
            }
            catch (Exception e)
            {
                throw new CalException("Cannot add item " + calName + " -- " + e.Message);
            }
        }

        public void remove(string calName)
        {
            bool wasRemoved = false;
            int index = calList.IndexOf(calName);
            // A missing name gives -1 and index 0 is the default, so neither is removed and both
            // end in the CalException below. With [Default, A, B, New] and B selected at 2,
            // removing B leaves Count - 1 = 2, so the selection steps back to A at 1.
            if (index > 0)
            {
                wasRemoved = calList.Remove(calName);
                // Steps the selection back when an entry before it goes, or when it would otherwise
                // point at the sentinel or past the end.
                if (wasRemoved && (index < this.selected || this.selected >= (this.calList.Count - 1)))
                {
                    this.selected--;
                }
            }

            if (!wasRemoved) { throw new CalException("Cannot remove item " + calName); }
        }

        /// <summary>
        /// Removes every custom entry, leaving only the default and the sentinel, and selects the
        /// default.
        /// </summary>
        public void clear()
        {
            try
            {
                while (this.calList.Count > 2)
                {
                    // Removes the entry just before the sentinel on each pass, so the default and
                    // the sentinel are kept.
                    this.calList.RemoveAt(this.calList.Count - 2);
                }
                this.selected = 0;
            }
            catch
            {
                throw new CalException("Cannot (properly) clear the cal list ");
            }
        }

        private void select(string calName)
        {
            try
            {
                int ii = this.calList.IndexOf(calName);
                // Valid targets run from 0 to Count - 2, which excludes the last entry, the
                // sentinel.
                if (ii >= 0 && ii < (this.calList.Count - 1)) { this.selected = ii; }
                else { throw new IndexOutOfRangeException("Cal list selected index is out of bounds"); }
            }
            catch (Exception e) { throw e; }
        }

        public string selectedCalibration
        {
            get
            {
                if (this.selected >= 0 && this.calList.Count >= 2) { return calList[this.selected]; }
                else { throw new CalException("Cal list has not been properly initialized, selected item = " + this.selected + ", list size = " + this.calList.Count); }
            }
            set
            {
                try { select(value); }
                catch (Exception e) { throw new CalException("Item " + value + " not found in calibration list. (" + e.Message + ")"); }
            }
        }

        public void setSelectedCalToDefault() { 
            if(this.calList.Count > 0) { this.selected = 0;  } 
        }

        public override string ToString()
        {
            string label = "";
            foreach (var s in this.calList)
            {
                // Lists every name except the sentinel, each followed by ", ", e.g. "Default, A,
                // ".
                if (!s.Equals(this.newCalName)) { label += (s + ", "); }
            }
            return label;
        }

        public List<string> calNames
        {
            // Returns the live list, sentinel included; changes made through it bypass the
            // selection bookkeeping.
            get { return this.calList; }
        }

        public List<string> customCalNames
        {
            get
            {
                // A new list of the entries from index 1 up to Count - 2, leaving out the default
                // and the sentinel.
                var temp = new List<string>();
                if (this.calNames.Count > 2)
                {
                    for (int ii = 1; ii < (this.calNames.Count - 1); ++ii)
                    {
                        temp.Add(this.calNames[ii]);
                    }
                }
                return temp;
            }
        }
    }
}
