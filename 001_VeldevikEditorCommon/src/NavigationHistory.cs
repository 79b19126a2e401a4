/*
 * Keeps visited code locations, newest at index 0, and mirrors them into a menu of at most 13
 * items plus back and forward buttons. Locations enter through SaveCurrentLocationToHistory or
 * AddToHistory, which skip captions already present. The Get methods only look up a neighbouring
 * entry; UpdateHistory then moves currentHistoryIndex, rebuilds the menu window and sets the
 * buttons. While the BeginUpdate/EndUpdate counter is above zero, ClearCurrentHistory does
 * nothing.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;

using Veldevik.Common;

namespace Veldevik.Editor.Common
{
    /// <summary>
    /// Presents explorer of text navigations.
    /// </summary>
    public class NavigationHistory
    {
        /// <summary>
        /// Menu window size; longer histories are shown through a window placed around the current
        /// entry.
        /// </summary>
        private const int MaxVisibleHistory = 13;
        /// <summary>
        /// -1 means no entry is current; higher indices are older entries.
        /// </summary>
        private int currentHistoryIndex = -1;

        private List<KeyValuePair<string, SymbolLocation>> history
            = new List<KeyValuePair<string, SymbolLocation>>();

        private int historyUpdateCount;
        /// <summary>
        /// Window start from the last UpdateHistory call, added to relative menu positions.
        /// </summary>
        private int lastOffset;

        /// <summary>
        /// Returns subsequent history item.
        /// </summary>
        public int GetNextHistory(ref KeyValuePair<string, SymbolLocation> pair)
        {
            // Steps toward older entries and returns the index without moving currentHistoryIndex;
            // on -1 the pair is left untouched.
            if(currentHistoryIndex >=0 && currentHistoryIndex < history.Count - 1)
            {
                pair = history[currentHistoryIndex + 1];
                return currentHistoryIndex + 1;
            }
            return -1;
        }

        /// <summary>
        /// Returns previous history item.
        /// </summary>
        public int GetPrevHistory(ref KeyValuePair<string, SymbolLocation> pair)
        {
            // Steps toward newer entries; returns -1 at index 0 or with no current entry.
            if (currentHistoryIndex > 0 && currentHistoryIndex < history.Count)
            {
                pair = history[currentHistoryIndex - 1];

                return currentHistoryIndex - 1;
            }
            return -1;
        }

        /// <summary>
        /// Adds location to symbol history.
        /// </summary>
        public void AddToHistory(SymbolLocation location, string text)
        {
            string symbol = GetFormattedHistoryString(location, text);

            // The whole caption is compared case-sensitively, so a repeat leaves the earlier entry
            // in place; Column is not part of the caption.
            foreach (KeyValuePair<string, SymbolLocation> pair in history)
            {
                if (string.Compare(pair.Key, symbol) == 0)
                    return;
            }

            // Shifts every existing index by one without adjusting currentHistoryIndex.
            history.Insert(0, new KeyValuePair<string, SymbolLocation>(
                symbol, location));
        }

        /// <summary>
        /// Adds current location and name of the file to the history of navigation .
        /// </summary>
        public void SaveCurrentLocationToHistory(System.Drawing.Point position, string fileName, string code)
        {
            SymbolLocation newLocation = new SymbolLocation();
            newLocation.Column = position.X;
            newLocation.Line = position.Y;
            newLocation.FileName = fileName;

            // trim at the word boundaries
            if (code.Length > 40)
            {
                // Scans back from index 40 for a space-like separator or punctuation; with a space
                // at index 30 the caption keeps the first 30 characters, trailing whitespace
                // trimmed.
                int pos = 40;

                for (; pos > 0; pos--)
                {
                    char curChar = code[pos];

                    if (char.IsSeparator(curChar) || char.IsPunctuation(curChar))
                        break;
                }

                // If nothing was found above index 1, the text is cut at 40 characters.
                pos = pos <= 1 ? 40 : pos;
                code = code.Substring(0, pos).TrimEnd();
            }

            AddToHistory(newLocation, code);
        }

        /// <summary>
        /// Clears navigation history.
        /// </summary>
        public void ClearHistory(
            ToolStripItemCollection items,
            ToolStripItem backward,
            ToolStripItem forward)
        {
            history.Clear();
            // Index -1 leaves no entry current, disables both buttons and empties a non-empty
            // menu.
            UpdateHistory(items, -1, backward, forward);
        }

        /// <summary>
        /// Clears navigation history after the current position.
        /// </summary>
        /// <remarks>
        /// This method should be called after we input some new text for navigation chain update. The caller should save the current location to the history after that..
        /// </remarks>
        public void ClearCurrentHistory(
            ToolStripItemCollection items, ToolStripItem backward, ToolStripItem forward)
        {
            if (historyUpdateCount > 0)
                return;

            if (currentHistoryIndex <= 0)
                return;

            // Drops every entry newer than the current one: from index 3, entries 2, 1 and 0 are
            // removed, leaving the former entry 3 current at index 0.
            while(currentHistoryIndex > 0)
            {
                history.RemoveAt(currentHistoryIndex - 1);
                currentHistoryIndex--;
            }

            UpdateHistory(items, 0, backward, forward);
        }

        /// <summary>
        /// Updates navigation history items.
        /// </summary>
        public void UpdateHistory(
            ToolStripItemCollection items,
            int newIndex,
            ToolStripItem backward,
            ToolStripItem forward)
        {
            UpdateHistory(items, newIndex, backward, forward, false);
        }

        /// <summary>
        /// Updates navigation history items.
        /// </summary>
        public void UpdateHistory(
            ToolStripItemCollection items,
            int newIndex,
            ToolStripItem backward,
            ToolStripItem forward,
            bool relative)
        {
            // With relative set, newIndex is a menu position added to lastOffset, capped at the
            // last entry; offset 4 and item 2 give index 6.
            currentHistoryIndex = Math.Min(
                (lastOffset > 0 & relative) ? lastOffset + newIndex : newIndex, history.Count - 1);

            int offset = 0;
            bool changed = false;

            if (history.Count > MaxVisibleHistory)
            {
                // With 20 entries and current 10, the window starts at 4 and shows entries 4 to
                // 16, the current one seventh.
                offset = Math.Max(0, currentHistoryIndex - 6);
            }

            // Rebuilds when a short history's length differs from the menu, or when the first
            // item's line or column no longer matches; file names are not compared.
            if (history.Count <= MaxVisibleHistory &&
                history.Count != items.Count)
                changed = true;

            lastOffset = offset;

            if (history.Count > offset && items.Count > 0)
            {
                var historyPair = history[offset];

                SymbolLocation? location = items.Count > 0 ? items[0].Tag as SymbolLocation : null;

                if (location is not null)
                {
                    if (historyPair.Value.Line != location.Line ||
                        historyPair.Value.Column != location.Column)
                        changed = true;
                }
            }

            if (changed)
            {
                items.Clear();

                for (int i = offset; i < history.Count; i++)
                {
                    if (items.Count >= MaxVisibleHistory)
                        break;

                    KeyValuePair<string, SymbolLocation> historyPair = history[i];

                    var menuItem = new ToolStripMenuItem(historyPair.Key)
                    {
                        Tag = historyPair.Value
                    };
                    items.Add(menuItem);
                }
            }

            // Every item must be a ToolStripMenuItem for this cast.
            for (int i = 0; i < items.Count; i++)
            {
                ((ToolStripMenuItem)items[i]).Checked = (i == (currentHistoryIndex - offset));
            }

            backward.Enabled = (history.Count > 0 && (currentHistoryIndex < (history.Count - 1)));
            forward.Enabled = (history.Count > 0 && currentHistoryIndex > 0);
        }

        /// <summary>
        /// Handles history updates.
        /// </summary>
        public int BeginUpdate()
        {
            // Calls nest and must be paired; the counter is not clamped, so an extra EndUpdate
            // makes it negative.
            historyUpdateCount++;

            return historyUpdateCount;
        }

        /// <summary>
        /// Handles history updates.
        /// </summary>
        public int EndUpdate()
        {
            historyUpdateCount--;

            return historyUpdateCount;
        }

        private string GetFormattedHistoryString(SymbolLocation location, string text)
        {
            string fileName = System.IO.Path.GetFileName(location.FileName);

            string name = string.Format("{0}:{1} - {2}",
                fileName, location.Line,
                text.Trim());

            return name;
        }
    }
}
