/*
 * Fills a zone selector from the ACV section of the transfer data, with one entry for each
 * exterior solar aperture. Each entry is labelled with the name of the zone whose AW_UID matches
 * the aperture's AW_spc_uid. Create wraps a base combo box seeded with the placeholder item ACV.
 * RefreshZones replaces the items only when the apertures read back differ from the cached _zones
 * list, and it keeps the previous selection by UID where that UID still exists.
 */
using System.Collections.Generic;

using System;
using System.Windows;
using System.Windows.Controls;

using AWLink;

using static AWLink.AW_LinkGet;


namespace teldavik
{
    public partial class AWBarACVCalcComboBox : AWBarZoneComboBox
    {
        protected AWBarACVCalcComboBox( AWBarComboBox awBarComboBox )
            : base( true, awBarComboBox )
        {
        }

        public static AWBarACVCalcComboBox Create( SelectionChangedEventHandler callback, int width = 128, int height = 24 )
        {
            // The ACV item is a plain string, not a ZoneUID, so the first refresh that finds
            // apertures clears it, and a refresh that finds none leaves it in place.
            return new AWBarACVCalcComboBox( AWBarComboBox.Create( new List<string>() { "ACV" }, callback, width, height ) );
        }


        public override void RefreshZones()
        {
            //Clear the items and repopulate...
            string node;
            string name = "";
            string uuid = "";
            string spc_uuid = "";
            int c;

            if( Aw_Application.AW_transfer_class == null )
            {
                return;
            }

            // Returns before the cached list or the combo box is touched, so a transfer with no
            // ACV section keeps the items already shown.
            if( Aw_Application.AW_transfer_class.GetNodeCount( "Transfer.Include.ACV", "", "" ) == 0 )
            {
                return;
            }
            List<ZoneUID> zones = new List<ZoneUID>();

            //Iterate through apertures, each named after the zone it belongs to...
            node = "Transfer.Include.ACV.Building.SolRadExt.ApertureExt";
            c = Aw_Application.AW_transfer_class.GetNodeCount( node, "", "" );
            for( int i = 0; i < c; i++ )
            {
                Aw_Application.AW_transfer_class.GetObject( node, "AW_UID", ref uuid, "", "", i );
                Aw_Application.AW_transfer_class.GetObject( node, "AW_spc_uid", ref spc_uuid, "", "", i );
                // Finds the zone name by filtering Zone nodes on AW_UID equal to the aperture's
                // space UID; the entry keeps the aperture node and aperture UID but shows the
                // zone's name.
                Aw_Application.AW_transfer_class.Get( "Transfer.Include.ACV.Building.Zone", "Name", ref name, "AW_UID", spc_uuid );

                if( name.Length > 0 && uuid.Length > 0 )
                {
                    ZoneUID uid = new ZoneUID( node, uuid, name );
                    zones.Add( uid );
                }
            }

            //If it is already in the list remove it. Otherwise add it...
            c = _zones.Count;
            // Walks backwards so that RemoveAt does not shift entries not yet checked.
            for( int i = c - 1; i >= 0; i-- )
            {
                if( zones.Contains( _zones[i] ) == false )
                {
                    _zones.RemoveAt( i );
                }
            }

            //Only continue if the list is different...
            if( c == _zones.Count && c == zones.Count )
            {
                return;
            }

            //Still has to be different...
            string selectedUUID = "";
            int selectedIndex = _comboBox.SelectedIndex;
            if( _comboBox.SelectedItem is ZoneUID selectedUid )
            {
                selectedUUID = selectedUid.UUID;
            }

            selectedIndex = 0;
            _zones = zones;
            _comboBox.Items.Clear();

            for( int i = 0; i < _zones.Count; i++ )
            {
                ZoneUID uid = _zones[i];
                if( uid.UUID.Equals( selectedUUID ) )
                {
                    selectedIndex = i;
                }

                _comboBox.Items.Add( _zones[i] );
            }

            ComboBox.IsEnabled = ( _comboBox.Items.Count > 0 );
            _comboBox.Visibility = IsVisible == true ? Visibility.Visible : Visibility.Collapsed;

            if( IsVisible == false )
            {
                return;
            }

            _comboBox.SelectedIndex = selectedIndex;
        }
    }
}
