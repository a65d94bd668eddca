/*
 * Holds a list of points as one text string, which is the only member serialized by the data
 * contract, and parses it into PointF values when Get is called. Each point is written as "x,y",
 * and points are joined by "|".
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Runtime.Serialization;

namespace Altaria.MIS.Tools.FanSelection.DesktopApp.Modules.Shared
{
    [DataContract]
    public class FanCurvePoints
    {
        private const char PointSeparator = '|';
        private const char PointValueSeparator = ',';

        [DataMember]
        public string RawPoints { get; private set; }

        public FanCurvePoints() : this(string.Empty)
        {
        }

        public FanCurvePoints(string rawPoints)
        {
            // A null input is stored as an empty string, so Get can always split it.
            RawPoints = rawPoints ?? string.Empty;
        }

        /// <summary>
        /// Entries without exactly one comma are skipped, so an empty string yields an empty array.
        /// For example, "1.234,5|bad" gives the single point (1.23, 5), because each value is
        /// rounded to two decimals.
        /// </summary>
        public PointF[] Get()
        {
            var points = new List<PointF>();
            var items = RawPoints.Split(PointSeparator);
            foreach (var item in items)
            {
                var xy = item.Split(PointValueSeparator);
                if (xy.Length == 2)
                {
                    // A value that fails to parse becomes 0 instead of dropping the point. Values are
                    // stored with a period for the decimals, whatever the current culture.
                    float.TryParse(xy[0], NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out var x);
                    float.TryParse(xy[1], NumberStyles.Float | NumberStyles.AllowThousands, CultureInfo.InvariantCulture, out var y);
                    var p = new PointF((float)Math.Round(x, 2), (float)Math.Round(y, 2));
                    points.Add(p);
                }
            }
            return points.ToArray();
        }
    }
}
