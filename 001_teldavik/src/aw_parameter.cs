/*
 * Holds one named parameter whose value can be a string, a single aw_node, a list of nodes, and
 * string attributes. Both constructors create the list and the dictionary, so callers can add to
 * them at once. The parameterless one leaves _name and _value null.
 */
using System.Collections.Generic;

namespace teldavik
{
    public partial class aw_parameter
    {

        public string _name;
        public string _value;
        public aw_node _node_value;
        public IList<aw_node> _node_value_array;
        public Dictionary<string, string> _attributes;

        public aw_parameter()
        {
            _node_value = null;
            this._node_value_array = SelfHolder259.j();
            this._attributes = SelfHolder260.j();
        }

        public aw_parameter(string name)
        {
            _name = name;
            this._node_value = null;
            this._node_value_array = SelfHolder259.j();
            this._attributes = SelfHolder260.j();
        }

        public void set_attribute(string attribute, string value)
        {
            // Passes the dictionary and the key/value pair on to SelfHolder261.
            SelfHolder261.j(this._attributes, attribute, value);
        }
    }
}
