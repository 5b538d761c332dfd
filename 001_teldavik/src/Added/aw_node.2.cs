// Added: the members the translator and SkylightDornevia call on aw_node / aw_parameter under other names; each
// does what the existing member of the same role does (add_parameter, add_child, get_parameter, set_parameter).
namespace teldavik
{
    public partial class aw_node
    {
        public static aw_node aw_constructor(string type)
        {
            return new aw_node(type);
        }

        /// <summary>Sets an attribute of the node (added when it is missing).</summary>
        public void aw_set_attibute(string name, string value)
        {
            foreach (aw_parameter a in _attributes)
            {
                if (a._name == name)
                {
                    a._value = value;
                    return;
                }
            }
            add_attribute(name, value);
        }

        public void aw_set_attibute(string name, aw_node value)
        {
            aw_parameter a = new aw_parameter(name);
            a._node_value = value;
            _attributes.Add(a);
        }

        public void aw_set_attibute(string name, System.Collections.Generic.IList<aw_node> values)
        {
            aw_parameter a = new aw_parameter(name);
            a._node_value_array = values;
            _attributes.Add(a);
        }

        /// <summary>The first child holding a parameter of this value, or null.</summary>
        public aw_node FindNodeByValue(string value)
        {
            foreach (aw_node child in _children)
            {
                foreach (aw_parameter p in child._parameters)
                {
                    if (p._value == value)
                        return child;
                }
            }
            return null;
        }

        public void SetXAttributeValue(string name, string value) => aw_set_attibute(name, value);

        public void AppendParameter(aw_parameter p) => add_parameter(p);

        public void AppendChild(aw_node child) => add_child(child);

        public void push_value(string name, string value) => add_parameter(name, value);

        public void push_value(string name, aw_node value) => add_parameter(name, value);

        public void push_value(string name, System.Collections.Generic.IList<aw_node> values) => add_parameter(name, values);

        public void Add(aw_parameter p) => add_parameter(p);

        public aw_parameter Get(string name) => get_parameter(name);

        public void Set(string name, string value) => set_parameter(name, value);
    }

    public partial class aw_parameter
    {
        public void SetName(string name)
        {
            _name = name;
        }
    }
}
