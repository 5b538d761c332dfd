/*
 * Two toolbar helpers. The first is a combo box whose items are ZoneUID entries built from the
 * ZONES rows of the transfer tab data, each matched to an EXTERNAL row through its uid. It
 * rebuilds its item list only when that set changes, and it keeps the earlier selection by UUID.
 * The second is a spacer rectangle that either holds a fixed width or takes an even share of a
 * width passed to UpdateSize. ResetSize sets that width back to zero.
 */
using AW_Schedule;
using AWLink;
using AWLink_Windows_Controls;
using AWLink_Windows_Converters;
using AW_Comment_Collector;
using AW_Lighting_Controls;
using AW_MEP_Utilities;
using AW_Schedule_Utilities;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection.Emit;
using System.Runtime.CompilerServices;
using System.Runtime.Versioning;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Windows.Documents;
using Xceed.Wpf.AvalonDock.Layout;
using System.Xml.Serialization;
using teldavik;

namespace teldavik
{
    /// <summary>
    /// combobox for solar reports, overwritten to display different items
    /// </summary>
    public partial class AWBarRTExCalcComboBox : AWBarZoneComboBox
    {
        protected AWBarRTExCalcComboBox(AWBarComboBox awBarComboBox) : base(true, awBarComboBox)
        {
        }
        /// <summary>
        /// factory method to create an instance of the class
        /// </summary>
        public new static AWBarRTExCalcComboBox Create(SelectionChangedEventHandler callback, int width = 128, int height = 24)
        {
            var awBarComboBox = new List<string> { TID.RTEX_KEY };
            // The underlying combo box is created with the single entry TID.RTEX_KEY and then
            // wrapped, and `new` hides the base Create.
            return new AWBarRTExCalcComboBox(AWBarComboBox.Create(awBarComboBox, callback, width, height));
        }
        /// <summary>
        /// transfer classのゾーンとソーラーレポートを紐づける
        /// </summary>
        public override void RefreshZones()
        {
            // The method returns with the current items untouched when there is no transfer data
            // or when the EXTERNAL table has no rows.
            if (Aw_Application.AW_transfer_class == null)
            {
                return;
            }
            if (Aw_Application.AW_transfer_class._transfer_tab_data_class.get(TID.EXTERNAL, "", "") == 0)
            {
                return;
            }
            List<ZoneUID> vs = new();
            string parentKey = TID.ZONES;
            string zoneUID = "";
            string reportUID = "";
            string sppUID = "";
            // For each ZONES row i, the report id is read from TID.UID and the spp id from "uid".
            // The zone id is then taken from the EXTERNAL row whose TID.UID equals that spp id.
            int zonecount = Aw_Application.AW_transfer_class._transfer_tab_data_class.get(parentKey, "", "");
            for (int i = 0; i < zonecount; i++)
            {
                Aw_Application.AW_transfer_class._transfer_tab_data_class.get(parentKey, TID.UID, ref reportUID, "", "", i);
                Aw_Application.AW_transfer_class._transfer_tab_data_class.get(parentKey, "uid", ref sppUID, "", "", i);
                Aw_Application.AW_transfer_class._transfer_tab_data_class.get(TID.EXTERNAL, TID.ZONE_UID, ref zoneUID,
                    TID.UID, sppUID);
                // A row that lacks either id is left out of the new list.
                if (zoneUID.Length > 0 && reportUID.Length > 0)
                {
                    vs.Add(new(parentKey, reportUID, zoneUID));
                }
            }
            int positionCount = _zones.Count;
            // The loop walks backwards so that RemoveAt does not shift indexes that are still to
            // be visited. It drops old zones that are absent from the new list, compared by
            // ZoneUID equality.
            for (int i = positionCount - 1; i >= 0; --i)
            {
                var zone = _zones[i];
                if (vs.Contains(zone))
                {
                    continue;
                }
                _zones.RemoveAt(i);
            }

            // If nothing was removed and both counts match, for example 3 old zones, 3 new zones
            // and all still present, the item list is not rebuilt.
            if (positionCount == _zones.Count && positionCount == vs.Count)
            {
                return;
            }
            string str = "";
            int nSelected = _comboBox.SelectedIndex;
            if (_comboBox.SelectedItem is ZoneUID selectedZone)
            {
                str = selectedZone.UUID;
            }
            // The item with the old selected UUID is selected again if it is still present, for
            // example at index 2; otherwise index 0 is selected.
            nSelected = 0;
            _zones = vs;
            _comboBox.Items.Clear();
            for (int index = 0; index < _zones.Count; ++index)
            {
                var item = _zones[index];
                if (item.UUID == str)
                {
                    nSelected = index;
                }
                _comboBox.Items.Add(_zones[index]);
            }
            // The combo box is collapsed when no zones remain, and it is only given a selection
            // when it is shown.
            IsVisible = _comboBox.Items.Count > 0;
            _comboBox.Visibility = IsVisible ? Visibility.Visible : Visibility.Collapsed;
            if (IsVisible)
            {
                _comboBox.SelectedIndex = nSelected;
            }
        }
    }

    /// <summary>
    /// 幅指定のスペーサー
    /// </summary>
    public partial class AWBarSpacer
    {
        private System.Windows.Shapes.Rectangle _rect;
        /// <summary>
        /// When this is true, the width stays as created, and UpdateSize and ResetSize leave it
        /// alone.
        /// </summary>
        private bool _fixed;
        private AWBarSpacer(System.Windows.Shapes.Rectangle rect, bool isFixed)
        {
            _rect = rect;
            _fixed = isFixed;
        }
        public static AWBarSpacer Create(bool isFixed, double width)
        {
            // A fixed spacer needs a positive width, or an ArgumentException is thrown. A flexible
            // spacer starts at width 0.
            if (isFixed)
            {
                if (width <= 0)
                {
                    throw new ArgumentException(TID.EXCEPTION_NODATA, nameof(width));
                }
            }
            var rect = new System.Windows.Shapes.Rectangle();
            rect.VerticalAlignment = VerticalAlignment.Stretch;
            rect.HorizontalAlignment = HorizontalAlignment.Stretch;
            rect.Width = isFixed ? width : 0;
            AWBarSpacer awBarSpacer = new AWBarSpacer(rect, isFixed);
            return awBarSpacer;
        }
        public System.Windows.Shapes.Rectangle Rect
        {
            get
            {
                return _rect;
            }
        }

        /// <summary>
        /// The width is split evenly by count, so width 300 with count 3 gives 100. A width or
        /// count of zero or less gives 0, which also avoids dividing by zero.
        /// </summary>
        public void UpdateSize(double width, int count)
        {
            if (_fixed)
            {
                return;
            }
            if (width <= 0)
            {
                _rect.Width = 0;
                return;
            }
            if (count <= 0)
            {
                _rect.Width = 0;
                return;
            }
            _rect.Width = width / count;
        }
        /// <summary>
        /// This returns true only when the width was actually cleared, so a fixed spacer returns
        /// false.
        /// </summary>
        public bool ResetSize()
        {
            if (_fixed)
            {
                return false;
            }
            _rect.Width = 0;
            return true;
        }
    }
}
