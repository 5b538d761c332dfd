// Added: the members the translator and SkylightDornevia call on aw_node / aw_parameter and none defines.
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









    }

    public partial class aw_parameter
    {
        public void SetName(string name)
        {
            _name = name;
        }
    }
}
