/*
 * Holds one file or directory in a UDF file-system tree: its name, ICB location, data length and
 * allocation extents. It links upward to a parent and downward to child nodes. Extra flags and
 * counters mark how the node is handled.
 */
using System;
using System.Collections.Generic;

namespace FileSystem
{
    public class UDF_NODE
    {
        public Boolean isDirectory;
        public UInt64 uniqueID;
        public Byte encoding;
        public String strName;

        public UInt64 locICB;
        public UInt64 lenData;

        public UDF_NODE parent;
        public List<UDF_NODE> children;

        public List<UDF_ALLOCATION> allocations;

        // Proprietary Members

        public Boolean isProtected = false;
        public Boolean isDummy = false;
        public Boolean isExtended = false;
        public Boolean isLastVOB = false;
        public Boolean isCLPIAssociated = false;
        public Boolean isCLPIDummy = false;
        public Boolean isMakeupBUP = false;
        public Boolean isDataError = false;
        
        public Int32 numDummy = 0;
        public Int32 noDummiedVTS = 0;

        /// <summary>
        /// The old length and the new ICB and data positions are kept as offset and sector pairs,
        /// all starting at zero.
        /// </summary>
        public UInt64 lenDataOld = 0;
        public UInt64 lenDataOffset = 0;
        public UInt64 offICBNew = 0;
        public UInt64 secICBNew = 0;
        public UInt64 offDataNew = 0;
        public UInt64 secDataNew = 0;

        public UDF_NODE()
        {
            // Both lists start out empty, so callers can add children and extents without null
            // checks.
            this.children = new List<UDF_NODE>();
            this.allocations = new List<UDF_ALLOCATION>();
        }
    }
}
