/*
 * Wraps a fixed-size WPF ComboBox filled from a list of strings. It exposes the control and a
 * visibility flag that the derived zone selectors read when they rebuild their items.
 */
using System.Collections.Generic;

using System.Windows;
using System.Windows.Controls;

namespace teldavik
{
    public partial class AWBarComboBox
    {
        /// <summary>
        /// Protected so that derived classes fill and read the same control that the ComboBox
        /// property returns.
        /// </summary>
        protected ComboBox _comboBox;
        private bool m_isVisible;


        protected AWBarComboBox( ComboBox comboBox )
        {
            _comboBox = comboBox;

            m_isVisible = true;
        }

        public static AWBarComboBox Create( List<string> items, SelectionChangedEventHandler callback, int width = 128, int height = 24 )
        {
            var comboBox = new ComboBox();
            comboBox.Width = width;
            comboBox.Height = height;
            comboBox.Margin = new Thickness( 0, 12, 0, 12 );
            comboBox.VerticalAlignment = VerticalAlignment.Center;

            // Null and empty strings are skipped and the first kept item is selected, so an empty
            // or all-blank list leaves SelectedIndex at -1.
            foreach( string s in items )
            {
                if( s != null && s.Length > 0 )
                {
                    comboBox.Items.Add( s );
                }
            }
            if( comboBox.Items.Count > 0 )
            {
                comboBox.SelectedIndex = 0;
            }

            if( callback != null )
            {
                comboBox.SelectionChanged += callback;
            }

            return new AWBarComboBox( comboBox );
        }

        public ComboBox ComboBox
        {
            get
            {
                return _comboBox;
            }
        }

        public bool IsVisible
        {
            get
            {
                return m_isVisible;
            }
            set
            {
                m_isVisible = value;
            }
        }
    }
}
