/*
 * Fills a zone selector from the RT12 section of the transfer data: optionally the building
 * itself, then each shell zone, then each zone, in that order. Each entry holds its transfer node
 * path, UUID and display name. Create seeds the control with the placeholder string RT12.
 * RefreshZones rebuilds the items only when the entries read back differ from the cached _zones
 * list, and it restores the earlier selection by UUID.
 */
using System.Collections.Generic;

using System;
using System.Windows;
using System.Windows.Controls;

using AWLink;

using static AWLink.AW_LinkGet;


namespace teldavik
{
    public partial class AWBarRT12CalcComboBox : AWBarZoneComboBox
    {
        protected AWBarRT12CalcComboBox( bool addBuilding, AWBarComboBox awBarComboBox )
            : base( addBuilding, awBarComboBox )
        {
        }

        public static AWBarRT12CalcComboBox Create( bool addBuilding, SelectionChangedEventHandler callback, int width = 128, int height = 24 )
        {
            // First refresh example: _zones is empty, so c=0. If nothing is read, all counts are 0
            // and the RT12 placeholder stays. Otherwise the placeholder, being a string rather
            // than a ZoneUID, gives no saved UUID, so index 0 is selected.
            return new AWBarRT12CalcComboBox( addBuilding, AWBarComboBox.Create( new List<string>() { "RT12" }, callback, width, height ) );
        }


        public override void RefreshZones()
        {
            //Clear the items and repopulate...
            string node;
            string name = "";
            string uuid = "";
            int c;

            if( Aw_Application.AW_transfer_class == null )
            {
                return;
            }

            // Returns before the cached list is touched, so the existing items remain when the
            // transfer has no RT12 section.
            if( Aw_Application.AW_transfer_class.GetNodeCount( "Transfer.Include.RT12", "", "" ) == 0 )
            {
                return;
            }
            List<ZoneUID> zones = new List<ZoneUID>();

            //Iterate through building and main zones for spaces.
            node = "Transfer.Include.RT12.Building";
            // The building entry, read with the UUID key, comes first and only when addBuilding
            // was set at creation.
            if( _addBuilding == true )
            {
                Aw_Application.AW_transfer_class.Get( node, "Name", ref name );
                Aw_Application.AW_transfer_class.Get( node, "UUID", ref uuid );

                if( name.Length > 0 && uuid.Length > 0 )
                {
                    ZoneUID uid = new ZoneUID( node, uuid, name );
                    zones.Add( uid );
                }
            }

            //Iterate through shell zones
            node = "Transfer.Include.RT12.Buildings.Building.ShellZones";
            c = Aw_Application.AW_transfer_class.GetNodeCount( node, "", "" );
            for( int i = 0; i < c; i++ )
            {
                Aw_Application.AW_transfer_class.GetObject( node, "Name", ref name, "", "", i );
                Aw_Application.AW_transfer_class.GetObject( node, "UUID", ref uuid, "", "", i );

                if( name.Length > 0 && uuid.Length > 0 )
                {
                    ZoneUID uid = new ZoneUID( node, uuid, name );
                    zones.Add( uid );
                }
            }

            //Iterate through zones
            node = "Transfer.Include.RT12.Building.Zone";
            c = Aw_Application.AW_transfer_class.GetNodeCount( node, "", "" );
            for( int i = 0; i < c; i++ )
            {
                Aw_Application.AW_transfer_class.GetObject( node, "Name", ref name, "", "", i );
                Aw_Application.AW_transfer_class.GetObject( node, "UUID", ref uuid, "", "", i );

                if( name.Length > 0 && uuid.Length > 0 )
                {
                    ZoneUID uid = new ZoneUID( node, uuid, name );
                    zones.Add( uid );
                }
            }

            //If it is already in the list remove it. Otherwise add it...
            c = _zones.Count;
            // Drops cached entries that are absent from the new read, walking backwards so
            // RemoveAt does not shift the indices still to be checked.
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

            // Defaults to the first entry; the loop below moves it to the entry whose UUID matches
            // the old selection, if there is one.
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
            ComboBox.Visibility = IsVisible == true ? Visibility.Visible : Visibility.Collapsed;

            // While the control is hidden, the rebuilt list gets no selection set here.
            if( IsVisible == false )
            {
                return;
            }

            _comboBox.SelectedIndex = selectedIndex;
        }
    }
}
