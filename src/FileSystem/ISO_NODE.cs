/*
 * Holds one node of a tree with a parent link and a child list, which the constructor creates
 * empty so children can be added at once, plus name, location, length and flag fields.
 */
using System.Collections.Generic;

namespace FileSystem
{
    public class ISO_NODE
    {
        public bool isDirectory;
        public byte dirNum;
        public string strName;
        public ulong locData;
        public ulong lenData;
        public ISO_NODE parent;
        public List<ISO_NODE> children;

        public bool isProtected;

        public bool isDummy;
        public bool isExtended;
        public int numDummy;
        public ulong offDataNew;
        public ulong secDataNew;

        public ISO_NODE()
        {
            this.children = new List<ISO_NODE>();
        }
    }
}
