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

        /// <summary>Sets a value of the node (added when it is missing): a node parameter, as the viewer and the
        /// material dialog read it back (get_parameter) and as node references are written (set_parameter).</summary>
        public void aw_set_attibute(string name, string value) => set_parameter(name, value);

        public void aw_set_attibute(string name, aw_node value) => set_parameter(name, value);

        public void aw_set_attibute(string name, System.Collections.Generic.IList<aw_node> values) => set_parameter(name, values);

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
