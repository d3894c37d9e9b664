/*
 * Collects candidate dents for one scale, keeping at most one dent per hash key that the scale
 * derives from a dent's coordinate. It also keeps per-tickmark lists, in insertion order, for
 * nearest-value searches. Clear, which the constructor calls, must run first because AddTickmark
 * and NearestScaleTickmark expect a list for each scale tickmark. CleanAndSortTickmarks turns the
 * surviving dents into an array sorted by value, closing range ends that dents sit on and dropping
 * dents outside the computed intervals.
 */
using System;
using System.Collections;
using DravoTec.WinForms.Gauge.Primitives;

namespace DravoTec.WinForms.Gauge.Labeling {
    internal class TickmarkHash : ITickmarkHash {
        Hashtable m_hash;
        TickmarkSet.TickmarkArray m_orderedScaleTickmarks;
        Scale m_scale;

        public TickmarkHash(Scale scale) {
            m_scale = scale;
            m_hash = new Hashtable();
            m_orderedScaleTickmarks = new TickmarkSet.TickmarkArray();

            Clear();
        }

        public void Clear() {
            m_hash.Clear();

            // Each of the scale's tickmarks gets a fresh empty list, discarding the dents gathered
            // before.
            foreach (Tickmark tm in m_scale.Tickmarks.GetTickmarksStartingWithLowPriorities()) {
                m_orderedScaleTickmarks[tm] = new ArrayList();
            }
        }

        public bool IsEmpty {
            get {
                return m_hash == null || m_hash.Count == 0;
            }
        }    

        // Returns the first tickmark that appears closest in value to 
        // the given value.
        public TickmarkDent NearestScaleTickmark(double value, Tickmark tickmark) {
            // The scan stops at the first dent, in insertion order, that reaches the value in the
            // scale's direction; the nearest dent so far is only the fallback when none does.
            // Example: on an increasing scale with dents 0, 10 and 20, value 12 returns 20, not
            // 10, while value 25 returns 20 as the nearest. An empty list gives null.
            bool iDir = m_scale.IsFromMinToMax;
            ArrayList scaleTickmarks = (ArrayList)m_orderedScaleTickmarks[tickmark];

            TickmarkDent aRet = null;
            foreach (TickmarkDent dent in scaleTickmarks) {
                if (iDir) {
                    if (dent.Value >= value) {
                        aRet = dent;
                        break;
                    }
                }
                else {
                    if (dent.Value <= value) {
                        aRet = dent;
                        break;
                    }
                }

                // If no exact match found, get nearest
                if (aRet == null) {
                    aRet = dent;
                }
                else {
                    if (Math.Abs(dent.Value - value) < Math.Abs(aRet.Value - value)) {
                        aRet = dent;
                    }
                }
            }

            return aRet;
        }

        private bool IsFirstValueCloserThanStartValue(double value1, double value2) {
            return
                Math.Abs(value1 - m_scale.Min) < Math.Abs(value2 - m_scale.Min);
        }

        private TickmarkDent GetLastInsertedScaleTickmark(Tickmark tickmark) {
            ArrayList scaleTickmarks = (ArrayList)m_orderedScaleTickmarks[tickmark];
            if (scaleTickmarks.Count == 0) return null;
            return (TickmarkDent)scaleTickmarks[scaleTickmarks.Count - 1];
        }

        public void AddTickmark(TickmarkDent tag) {
            // Only dents of this scale's own section go into the ordered lists; dents of other
            // sections still compete for a hash slot below.
            if (tag.Tickmark.RelatedBaseSection == m_scale) {
                ArrayList scaleTickmarks = (ArrayList)m_orderedScaleTickmarks[tag.Tickmark];
                scaleTickmarks.Add(tag);
            }

            float key = m_scale.GetTickmarkHashKey(tag.Coordinate);
            TickmarkDent currentDent = (TickmarkDent)m_hash[key];

            // The new dent takes the slot when the slot is empty, holds another section's dent, or
            // HighestPriority is positive for the new tickmark. On a priority tie it also wins if
            // its value is nearer the scale Min. Example: with Min 0 and a slot holding 10, a new
            // 5 wins.
            if (currentDent == null
                    || currentDent.Tickmark.RelatedBaseSection != tag.Tickmark.RelatedBaseSection
                    || TickmarkSet.HighestPriority(tag.Tickmark, currentDent.Tickmark) > 0
                    || (TickmarkSet.HighestPriority(tag.Tickmark, currentDent.Tickmark) == 0
                            && IsFirstValueCloserThanStartValue(tag.Value, currentDent.Value))
               ) {
                m_hash[key] = tag;
            }
        }

        public void AddRequiredTickmark(TickmarkDent tag) {
            // Set the value directly on the hashtable
            m_hash[m_scale.GetTickmarkHashKey(tag.Coordinate)] = tag;
        }

        // This is not a class invariant but this member should return a sorted array of dents.
        public TickmarkDent[] CleanAndSortTickmarks(Section[] processedSections) {
            // Copying into an IRange[] makes the call bind to the IRange[] overload; passing the
            // Section[] directly would select this overload again.
            IRange[] processedRanges = new IRange[processedSections.Length];
            for (int i = 0; i < processedSections.Length; i++) {
                processedRanges[i] = processedSections[i];
            }

            return CleanAndSortTickmarks(processedRanges);
        }

        // This is not a class invariant but this member should return a sorted array of dents.
        public TickmarkDent[] CleanAndSortTickmarks(IRange[] processedSections) {
            // Resolve close ValueLabels. 
            // If a tickmark is at the edge of a range, it can (by design) fall outside the range
            // It happens when min equals range.Min or max equals range.Max.
            ArrayList tags = new ArrayList();
            tags.AddRange(m_hash.Values);
            // Sorting uses TickmarkDent's IComparable, so the order is ascending by Value, and the
            // filtering below keeps that order.
            tags.Sort();
            foreach (TickmarkDent dent in tags) {
                if (dent.Value == dent.Range.MinValue) {
                    dent.Range.MakeMinClose();
                }
                if (dent.Value == dent.Range.MaxValue) {
                    dent.Range.MakeMaxClose();
                }
            }

            // Eliminate the tickmarks that acutally do not fall within a range.
            if (m_scale.Sections.Count > 0) {
                // Intervals are built only when the scale has sections; otherwise every collected
                // dent is returned sorted.
                RangeIntervalBuilder rangeIntervalBuilder = new RangeIntervalBuilder(new RangeInterval(m_scale), processedSections);
                RangeIntervalCollection intervalColl = rangeIntervalBuilder.CreateIntervals();
                ArrayList validTags = new ArrayList();

                foreach (TickmarkDent dent in tags) {
                    foreach (RangeInterval interval in intervalColl) {
                        // A dent stays if an interval for its own tickmark's section contains its
                        // value, or if it sits on a scale end marked always displayed. That second
                        // test runs inside the loop, so it still needs at least one interval. The
                        // break keeps each dent from being added twice.
                        if (interval.Contains(dent.Value) &&
                            interval.BaseRange == dent.Tickmark.RelatedBaseSection
                            ||
                            (dent.Value == m_scale.Max && m_scale.MaxAlwaysDisplayed
                            ||
                             dent.Value == m_scale.Min && m_scale.MinAlwaysDisplayed)
                           ) {
                            validTags.Add(dent);
                            break;
                        }
                    }
                }

                tags = validTags;
            }

            return (TickmarkDent[])tags.ToArray(typeof(TickmarkDent));
        }
    }
}
