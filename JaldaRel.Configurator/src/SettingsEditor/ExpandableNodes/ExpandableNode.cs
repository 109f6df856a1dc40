/*
 * Holds four mutable public fields, an index, an expanded flag, a string and a child count, all
 * set by the constructor.
 */
using System;

namespace JaldaRel.SettingsEditor.ExpandableNodes
{
    public class ExpandableNode
    {
        public int Index;
        public bool Expanded;
        public string NextRow;
        public int NumberOfChild;

        /// <summary>
        /// Stores each argument unchecked, so negative counts or a null string pass through as
        /// given.
        /// </summary>
        public ExpandableNode(int index, bool expanded, string nextRow, int children)
        {
            Index = index;
            Expanded = expanded;
            NextRow = nextRow;
            NumberOfChild = children;
        }
    }
}
