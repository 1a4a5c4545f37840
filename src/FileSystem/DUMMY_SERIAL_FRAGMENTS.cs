/*
 * Tracks which serial numbers from 0 to 99999 are still free, as a sorted list of disjoint
 * inclusive ranges that starts as one range covering them all. maskAt marks one serial as used,
 * and getNextAt claims the lowest free serial at or above a requested one. Both methods shrink,
 * split or drop the range that holds the serial, so the list stays ordered and non-overlapping.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;

namespace FileSystem {
	public class DUMMY_SERIAL_FRAGMENT {
		public int start;
		public int end;
		[MethodImpl(MethodImplOptions.NoInlining)]
		public DUMMY_SERIAL_FRAGMENT() { }
	}

	public class DUMMY_SERIAL_FRAGMENTS {
		const int MAX_M2TS_SEQ = 99999;
		const int MIN_M2TS_SEQ = 0;
		/// <summary>
		/// Free ranges in ascending order; an empty list means every serial is taken.
		/// </summary>
		List<DUMMY_SERIAL_FRAGMENT> fragments;
		[MethodImpl(MethodImplOptions.NoInlining)]
		public DUMMY_SERIAL_FRAGMENTS() {
			fragments = new List<DUMMY_SERIAL_FRAGMENT>();
			fragments.Add(new DUMMY_SERIAL_FRAGMENT {
				start = MIN_M2TS_SEQ,
				end = MAX_M2TS_SEQ
			});
		}
		[MethodImpl(MethodImplOptions.NoInlining)]
		public void maskAt(int serial) {
			if (serial < 0 || serial > MAX_M2TS_SEQ)
				return;
			for (int i = 0; i < fragments.Count; i++) {
				// Ranges are sorted, so a serial below this start lies in a gap and is already
				// used, and nothing changes.
				if (serial < fragments[i].start) {
					break;
				}
				if (serial == fragments[i].start) {
					fragments[i].start++;
					if (fragments[i].start > fragments[i].end) {
						fragments.RemoveAt(i);
					}
					break;
				}
				if (serial == fragments[i].end) {
					fragments[i].end--;
					if (fragments[i].start > fragments[i].end) {
						fragments.RemoveAt(i);
					}
					break;
				}
				// A serial strictly inside the range splits it; for example, masking 5 in
				// [0,99999] leaves [0,4] and [6,99999].
				if (serial < fragments[i].end) {
					DUMMY_SERIAL_FRAGMENT frag = fragments[i];
					fragments.RemoveAt(i);
					fragments.Insert(i, new DUMMY_SERIAL_FRAGMENT {
						start = frag.start,
						end = serial - 1
					});
					fragments.Insert(i + 1, new DUMMY_SERIAL_FRAGMENT {
						start = serial + 1,
						end = frag.end
					});
					break;
				}
			}
		}

		[MethodImpl(MethodImplOptions.NoInlining)]
		public bool getNextAt(ref int serial) {
			if (serial < 0 || serial > MAX_M2TS_SEQ)
				return false;
			for (int i = 0; i < fragments.Count; i++) {
				// A serial in the gap before this range moves up to its start; for example, after
				// masking 5, getNextAt(5) returns 6 and leaves [7,99999].
				if (serial <= fragments[i].start) {
					serial = fragments[i].start;
					fragments[i].start++;
					if (fragments[i].start > fragments[i].end) {
						fragments.RemoveAt(i);
					}
					return true;
				}
				if (serial == fragments[i].end) {
					fragments[i].end--;
					if (fragments[i].start > fragments[i].end) {
						fragments.RemoveAt(i);
					}
					return true;
				}
				// A free serial inside the range is kept as passed, and the range is split around
				// it.
				if (serial < fragments[i].end) {
					DUMMY_SERIAL_FRAGMENT frag = fragments[i];
					fragments.RemoveAt(i);
					fragments.Insert(i, new DUMMY_SERIAL_FRAGMENT {
						start = frag.start,
						end = serial - 1
					});
					fragments.Insert(i + 1, new DUMMY_SERIAL_FRAGMENT {
						start = serial + 1,
						end = frag.end
					});
					return true;
				}
			}
			// No range ends at or above the serial, so nothing is claimed and serial is left
			// unchanged.
			return false;
		}
	}
}
