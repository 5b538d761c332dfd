/*
 * Provides a zone selector whose items are ZoneUID entries read from the RT5 section of the
 * transfer data, optionally led by the building itself. Create hooks DropDownOpened so that
 * RefreshZones runs each time the list opens. RefreshZones compares the newly read entries with
 * the cached _zones, rebuilds the control's items when they differ and restores the selection by
 * UID. GetSelectedNode and GetSelectedUUID map the control's SelectedIndex back into _zones, which
 * relies on the items being added in _zones order.
 */
using System.Collections.Generic;

using System;
using System.Windows;
using System.Windows.Controls;

using AWLink;

using static AWLink.AW_LinkGet;


namespace teldavik
{
    public partial class AWBarZoneComboBox : AWBarComboBox
    {
        /// <summary>
        /// Pairs a transfer node path with its UID and display name. The default struct equality
        /// used by List.Contains compares all three fields, so a renamed zone counts as a new
        /// entry. ToString supplies the text that the combo box shows.
        /// </summary>
        public struct ZoneUID
        {
            private string m_node;
            private string m_uuid;
            private string m_name;

            public ZoneUID( string node, string uuid, string name )
            {
                m_node = node;
                m_uuid = uuid;
                m_name = name;
            }

            public string Node
            {
                get
                {
                    return m_node;
                }
            }

            public string UUID
            {
                get
                {
                    return m_uuid;
                }
            }

            public override string ToString()
            {
                return m_name;
            }
        }

        /// <summary>
        /// Cached entries kept in the same order as the control's items, so one SelectedIndex
        /// indexes both.
        /// </summary>
        protected List<ZoneUID> _zones;
        protected bool _addBuilding;

        protected AWBarZoneComboBox( bool addBuilding, AWBarComboBox awBarComboBox )
            : base( awBarComboBox.ComboBox )
        {
            _zones = new List<ZoneUID>();
            _addBuilding = addBuilding;
        }

        public static AWBarZoneComboBox Create( bool addBuilding, SelectionChangedEventHandler callback, int width = 128, int height = 24 )
        {
            // Starts with no items. This Create also refreshes whenever the drop-down opens, which
            // the ACV and RT12 Create methods do not set up.
            var result = new AWBarZoneComboBox( addBuilding, Create( new List<string>(), callback, width, height ) );
            result.ComboBox.DropDownOpened += result.OpenComboBox;

            return result;
        }

        public string GetSelectedNode()
        {
            int index = _comboBox.SelectedIndex;

            // The range check returns an empty string for no selection (-1) and for a placeholder
            // item that has no cached entry.
            if( index >= 0 && index < _zones.Count )
            {
                ZoneUID uid = _zones[index];
                return uid.Node;
            }

            return "";
        }


        public string GetSelectedUUID()
        {
            int index = _comboBox.SelectedIndex;

            if( index >= 0 && index < _zones.Count )
            {
                ZoneUID uid = _zones[index];
                return uid.UUID;
            }

            return "";
        }


        public virtual void RefreshZones()
        {
            //Clear the items and repopulate...
            string name = "";
            string item = "";

            if( Aw_Application.AW_transfer_class == null )
            {
                return;
            }

            // The building node and its zones are read with the AW_UID key.
            string transferPath = "Transfer.Include.RT5.Building.Building";
            List<ZoneUID> zones = new List<ZoneUID>();

            if( _addBuilding == true )
            {
                Aw_Application.AW_transfer_class.Get( transferPath, "Name", ref name );
                Aw_Application.AW_transfer_class.Get( transferPath, "AW_UID", ref item );

                if( name.Length > 0 && item.Length > 0 )
                {
                    ZoneUID uid = new ZoneUID( transferPath, item, name );
                    zones.Add( uid );
                }
            }

            //Iterate through main zones...
            transferPath = "Transfer.Include.RT5.Building.Building.Zone";
            int c = Aw_Application.AW_transfer_class.GetNodeCount( transferPath, "", "" );
            for( int i = 0; i < c; i++ )
            {
                Aw_Application.AW_transfer_class.GetObject( transferPath, "Name", ref name, "", "", i );
                Aw_Application.AW_transfer_class.GetObject( transferPath, "AW_UID", ref item, "", "", i );

                if( name.Length > 0 && item.Length > 0 )
                {
                    ZoneUID uid = new ZoneUID( transferPath, item, name );
                    zones.Add( uid );
                }
            }

            //If it is already in the list remove it. Otherwise add it...
            c = _zones.Count;
            // Removes cached entries missing from the new read. Example: cached [A,B,C] and read
            // [A,C] removes B, which leaves 2 against c=3, so the list is rebuilt.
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
            // Only a ZoneUID item gives a UID to keep; a plain string item leaves it empty, so the
            // first entry ends up selected.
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
            // Visibility follows the IsVisible flag, which is applied only when the list is
            // rebuilt.
            ComboBox.Visibility = IsVisible == true ? Visibility.Visible : Visibility.Collapsed;

            if( IsVisible == false )
            {
                return;
            }

            _comboBox.SelectedIndex = selectedIndex;
        }


        private void OpenComboBox( object sender, EventArgs e )
        {
            RefreshZones();
        }
    }
}
