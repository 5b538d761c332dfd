/*
 * Represents one node of a tree of typed nodes that is written to XML and read back. Each node
 * holds a type, attributes, named parameters and child nodes. A parameter's value is either plain
 * text, a reference to another node, or a list of node references. Typical use is to build the
 * tree, call fill_ids on the root to number it, and then write each node separately (flatten lists
 * them). A node element names other nodes only by their Id, and pending mesh data is turned into
 * parameters when the node is written. CreateList and Create rebuild the tree from such XML,
 * resolving id references recursively.
 */
using Autodesk.Revit.DB;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;

namespace teldavik
{
	public partial class aw_node
	{
		public string _type;
		/// <summary>
		/// Stays 0 until fill_ids runs; it is written as the id attribute and as the value of every
		/// reference to this node.
		/// </summary>
		public int Id;
		/// <summary>
		/// Holds the id string read from parsed XML; FindNode matches on it so each id becomes one
		/// shared instance.
		/// </summary>
		public string _temp_internal_id;
		public IList<aw_parameter> _attributes;
		public IList<aw_parameter> _parameters;
		/// <summary>
		/// Children are written only as id references, never nested, so each child must be written
		/// as its own node element.
		/// </summary>
		public IList<aw_node> _children;
		/// <summary>
		/// Pending mesh data; fill_mesh_data turns it into a parameter on the next write and then
		/// clears it.
		/// </summary>
		public aw_array<XYZ> _vertices;
		public aw_array<uint> _triangles;

		/// <summary>
		///  node class to represent AW file main node types
		/// </summary>
		public aw_node()
		{
			_attributes = new List<aw_parameter>();
			_parameters = new List<aw_parameter>();
			_children = new List<aw_node>();
			_vertices = null;
			_triangles = null;
		}

		public aw_node( string tp )
		{
			_type = tp;
			_attributes = new List<aw_parameter>();
			_parameters = new List<aw_parameter>();
			_children = new List<aw_node>();
			_vertices = null;
			_triangles = null;
		}

		/// <summary>
		/// Shared by all nodes and filled on first use by InitStandardMaterials.
		/// </summary>
		private static readonly Dictionary<string, List<string>> standardMaterials = new Dictionary<string, List<string>>();

		public void add_parameter( aw_parameter p )
		{
			_parameters.Add( p );
		}

		public void add_parameter( string name, string value )
		{
			aw_parameter p = new aw_parameter( name );
			p._value = value;
			_parameters.Add( p );
		}

		public void add_parameter( string name, aw_node value )
		{
			aw_parameter p = new aw_parameter( name );
			p._node_value = value;
			_parameters.Add( p );
		}

		public void add_parameter( string name, IList<aw_node> value_array )
		{
			aw_parameter p = new aw_parameter( name );
			p._node_value_array = value_array;
			_parameters.Add( p );
		}

		/// <summary>
		/// Goes through get_parameter, so a missing name is created first, and only the first
		/// parameter with that name is changed.
		/// </summary>
		public void set_parameter( string name, string value )
		{
			aw_parameter p = get_parameter( name );
			p._value = value;
		}

		public void set_parameter( string name, aw_node value )
		{
			aw_parameter p = get_parameter( name );
			p._node_value = value;
		}

		public void set_parameter( string name, IList<aw_node> value_array )
		{
			aw_parameter p = get_parameter( name );
			p._node_value_array = value_array;
		}

		/// <summary>
		/// Only the first match is removed; the break also keeps the foreach from going on after
		/// the list has changed.
		/// </summary>
		public void remove_parameter( string name )
		{
			foreach ( aw_parameter p in _parameters )
			{
				if ( p._name == name )
				{
					_parameters.Remove( p );
					break;
				}
			}
		}

		public void add_attribute( string name, string value )
		{
			aw_parameter a = new aw_parameter( name );
			a._value = value;
			_attributes.Add( a );
		}

		/// <summary>
		/// Never returns null: when no parameter has this name, a new one with an empty value is
		/// appended, so a failed lookup still changes the node.
		/// </summary>
		public aw_parameter get_parameter( string name )
		{
			foreach ( aw_parameter p in _parameters )
			{
				if ( p._name == name )
					return p;
			}

			// create new one
			aw_parameter nP = new aw_parameter( name );
			nP._value = "";
			_parameters.Add( nP );

			return nP;
		}

		public void add_child( aw_node nd )
		{
			_children.Add( nd );
		}

		/// <summary>
		/// Returns the first direct child of this type, or creates and adds one, so repeated calls
		/// return the same node.
		/// </summary>
		public aw_node find_default_shader()
		{
			// default shader type
			foreach ( aw_node n in _children )
			{
				if ( n._type == "shader_RenderingShaderInfo" )
					return n;
			}

			aw_node m = new aw_node( "shader_RenderingShaderInfo" );
			add_child( m );
			return m;
		}

		/// <summary>
		/// Only direct children are searched, and the first match wins.
		/// </summary>
		public aw_node find_opening( string name )
		{
			foreach ( aw_node n in _children )
			{
				if ( n._type == "IfcOpening" )
				{
					foreach ( aw_parameter p in n._parameters )
					{
						if ( p._name == "Name_InstName" )
						{
							if ( p._value == name )
							{
								return n;
							}
						}
					}
				}
			}

			return null;
		}

		public aw_node find_room_group( string name )
		{
			foreach ( aw_node n in _children )
			{
				if ( n._type == "room_RoomGroup" )
				{
					foreach ( aw_parameter p in n._parameters )
					{
						if ( p._name == "Room_GroupName" )
						{
							if ( p._value == name )
							{
								return n;
							}
						}
					}
				}
			}

			return null;
		}

		/// <summary>
		/// nameCorrect starts true, so a mesh without a Name_InstName parameter matches any name. A
		/// material matches only through a Shading_SurSh reference to a general shader with that
		/// ShaderName. For example, a mesh whose shader is named "Glass" and which has no name
		/// parameter is returned by find_mesh(type, "x", "Glass").
		/// </summary>
		public aw_node find_mesh( string mesh_type, string name, string mtr )
		{
			foreach ( aw_node n in _children )
			{
				if ( n._type == mesh_type )
				{
					bool noMaterial = true;
					bool nameCorrect = true;
					foreach ( aw_parameter p in n._parameters )
					{
						if ( p._name == "Name_InstName" )
						{
							nameCorrect = p._value == name;
						}
						else if ( p._name == "Shading_SurSh" )
						{
							aw_node sh = p._node_value;
							if ( sh != null )
							{
								if ( sh._type == "shader_GeneralShaderInfo" )
								{
									foreach ( aw_parameter p2 in sh._parameters )
									{
										if ( p2._name == "GeneralShdInfo_ShaderName" )
										{
											if ( p2._value == mtr )
											{
												noMaterial = false;
												break;
											}
										}
									}
								}
							}
						}
					}

					if ( nameCorrect && !noMaterial )
					{
						return n;
					}
				}
			}
			return null;
		}

		public aw_node find_shader( string mtr )
		{
			foreach ( aw_node n in _children )
			{
				if ( n._type == "shader_GeneralShaderInfo" )
				{
					foreach ( aw_parameter p in n._parameters )
					{
						if ( p._name == "GeneralShdInfo_ShaderName" )
						{
							if ( p._value == mtr )
							{
								return n;
							}
						}
					}
				}
			}

			return null;
		}

		/// <summary>
		/// Numbers the subtree depth-first, parent before children, and leaves start_id one past
		/// the last number used. Example: with start_id 1, a root with two leaf children gets 1,
		/// the children get 2 and 3, and start_id ends at 4.
		/// </summary>
		public void fill_ids( ref int start_id )
		{
			Id = start_id;
			start_id++;

			foreach ( aw_node child in _children )
			{
				child.fill_ids( ref start_id );
			}
		}

		/// <summary>
		/// Mesh data is converted first so it appears as parameters. A parameter's content is
		/// chosen in order: the referenced node's Id, then the space-separated Ids of the node
		/// array, then the plain value.
		/// </summary>
		public void write_xml( XmlWriter xml_writer )
		{
			fill_mesh_data();

			xml_writer.WriteStartElement( "node" );
			xml_writer.WriteAttributeString( "id", Id.ToString() );
			xml_writer.WriteAttributeString( "type", _type );

			foreach ( aw_parameter p in _attributes )
			{
				xml_writer.WriteAttributeString( p._name, p._value );
			}

			foreach ( aw_parameter p in _parameters )
			{
				xml_writer.WriteStartElement( p._name );

				// Attributes kept from parsing are written back onto the parameter element.
				foreach ( KeyValuePair<string, string> pair in p._attributes )
				{
					xml_writer.WriteAttributeString( pair.Key, pair.Value );
				}

				if ( p._node_value != null )
				{
					xml_writer.WriteValue( p._node_value.Id );
				}
				else if ( p._node_value_array.Count > 0 )
				{
					string v = "";
					foreach ( aw_node n in p._node_value_array )
					{
						if ( v.Length > 0 )
							v = v + " ";
						v = v + n.Id;
					}

					xml_writer.WriteValue( v );
				}
				else
				{
					xml_writer.WriteValue( p._value );
				}

				xml_writer.WriteEndElement();
			}

			foreach ( aw_node n in _children )
			{
				xml_writer.WriteStartElement( "child" );
				xml_writer.WriteValue( n.Id );
				xml_writer.WriteEndElement();
			}

			xml_writer.WriteEndElement();
		}

		/// <summary>
		/// Counts this node plus all descendants; a node reached twice in the tree is counted
		/// twice.
		/// </summary>
		public int count()
		{
			int val = 1;

			foreach ( aw_node p in _children )
			{
				val += p.count();
			}

			return val;
		}

		/// <summary>
		/// Uses the same order as fill_ids, so after fill_ids from the same root, list position i
		/// holds the node with Id start plus i.
		/// </summary>
		public void flatten( IList<aw_node> node_list )
		{
			node_list.Add( this );

			foreach ( aw_node c in _children )
			{
				c.flatten( node_list );
			}
		}

		/// <summary>
		/// Builds the same layout as write_xml by hand. Only plain parameter values go through
		/// EscapeXml, while the type, node attributes and names are inserted unchanged. Parameter
		/// attributes are not written here.
		/// </summary>
		public string write_to_xml_string()
		{
			fill_mesh_data();
			string output = "<node id=\"" + Id + "\" type=\"" + _type + "\" ";

			foreach ( aw_parameter p in _attributes )
			{
				output += " " + p._name + "=\"" + p._value + "\" ";
			}
			output += ">";

			foreach ( aw_parameter p in _parameters )
			{
				output += "<" + p._name + ">";

				if ( p._node_value != null )
				{
					output += p._node_value.Id;
				}
				else if ( p._node_value_array.Count > 0 )
				{
					string v = "";
					foreach ( aw_node n in p._node_value_array )
					{
						if ( v.Length > 0 )
							v = v + " ";
						v = v + n.Id;
					}

					output += v;
				}
				else
				{
					output += EscapeXml( p._value );
				}

				output += "</" + p._name + ">";
			}

			foreach ( aw_node n in _children )
			{
				output += "<child>" + n.Id + "</child>";
			}

			output += "</node>";

			return output;
		}

		/// <summary>
		/// Each array is cleared after it is converted, so later calls add no duplicate parameters.
		/// </summary>
		public void fill_mesh_data()
		{
			if ( _vertices != null && _vertices._size > 0 )
			{
				aw_parameter vertex_params = new aw_parameter( "TriangleMesh_VertexCoordinates" );

				// Three strings per vertex, written in Y, X, Z order with six decimals in
				// invariant culture. For example, XYZ(1,2,3) becomes "2.000000 1.000000 3.000000".
				string[] vertices = new string[( int )_vertices._size * 3];

				int i = 0;
				foreach ( XYZ xyz in _vertices )
				{
					vertices[i + 0] = String.Format( CultureInfo.InvariantCulture, "{0:F6}", xyz.Y );
					vertices[i + 1] = String.Format( CultureInfo.InvariantCulture, "{0:F6}", xyz.X );
					vertices[i + 2] = String.Format( CultureInfo.InvariantCulture, "{0:F6}", xyz.Z );

					i += 3;
				}

				vertex_params._value = string.Join( " ", vertices );
				add_parameter( vertex_params );

				_vertices = null;
			}

			if ( _triangles != null && _triangles._size > 0 )
			{
				aw_parameter faceverts = new aw_parameter( "TriangleMesh_VertexIndices" );
				// One string per stored index, written in storage order with no grouping into
				// triangles.
				string[] triangles = new string[( int )_triangles._size];
				int i = 0;
				foreach ( uint t in _triangles )
				{
					triangles[i] = t.ToString();

					i++;
				}

				faceverts._value = string.Join( " ", triangles );
				add_parameter( faceverts );

				_triangles = null;
			}
		}

		/// <summary>
		/// The ampersand is replaced first, so the entities added by the later replacements are not
		/// escaped a second time. Apostrophes are left unchanged.
		/// </summary>
		private string EscapeXml( string text )
		{
			string result = text;
			result = result.Replace( "&", "&amp;" );
			result = result.Replace( "<", "&lt;" );
			result = result.Replace( ">", "&gt;" );
			result = result.Replace( "\"", "&quot;" );
			return result;
		}

		/// <summary>
		/// Returns every node created during parsing, in creation order. On any exception it
		/// returns whatever was collected up to that point.
		/// </summary>
		public static List<aw_node> CreateList( string xml )
		{
			List<aw_node> retList = new List<aw_node>();

			try
			{
				XmlDocument xmlTree = new XmlDocument();
				xmlTree.LoadXml( xml );

				XmlNode selectedNode = xmlTree.DocumentElement;

				// Starts at the document element and checks it and its following siblings for the
				// literal name "ROOT_ELEMENT_NAME".
				while ( selectedNode != null && selectedNode.Name != "ROOT_ELEMENT_NAME" )
					selectedNode = selectedNode.NextSibling;

				if ( selectedNode == null )
					return retList;

				XmlNodeList childrenNodes = selectedNode.ChildNodes;

				// Parsing begins at the element whose id is "ROOT_NODE_ID", so elements not
				// reachable from it are not created.
				aw_node.CreateNode( retList, childrenNodes, FindXmlNode( childrenNodes, "ROOT_NODE_ID" ) );

				return retList;
			}
			catch ( Exception )
			{
				return retList;
			}
		}

		/// <summary>
		/// Same parsing as CreateList, but returns only the root node, or null when the root is
		/// missing or any exception occurs.
		/// </summary>
		public static aw_node Create( string xml )
		{
			try
			{
				XmlDocument xmlTree = new XmlDocument();
				xmlTree.LoadXml( xml );

				XmlNode selectedNode = xmlTree.DocumentElement;

				while ( selectedNode != null && selectedNode.Name != "ROOT_ELEMENT_NAME" )
					selectedNode = selectedNode.NextSibling;

				if ( selectedNode == null )
					return null;

				XmlNodeList childrenNodes = selectedNode.ChildNodes;

				return aw_node.CreateNode( new List<aw_node>(), childrenNodes, FindXmlNode( childrenNodes, "ROOT_NODE_ID" ) );
			}
			catch ( Exception )
			{
				return null;
			}
		}

		/// <summary>
		/// Linear scan, so resolving n references costs about n squared comparisons.
		/// </summary>
		public static aw_node FindNode( List<aw_node> nodes, string id )
		{
			for ( int i = 0; i < nodes.Count; i++ )
			{
				if ( nodes[i]._temp_internal_id == id )
					return nodes[i];
			}

			return null;
		}

		static XmlNode FindXmlNode( XmlNodeList nodes, string id )
		{
			for ( int i = 0; i < nodes.Count; i++ )
			{
				XmlNode node = nodes.Item( i );
				if ( node.Attributes != null )
				{
					if ( node.Attributes.GetNamedItem( "id" ) != null )
					{
						if ( node.Attributes.GetNamedItem( "id" ).Value == id )
						{
							return node;
						}
					}
				}
			}

			return null;
		}

		/// <summary>
		/// Builds the node for node_element and registers it in existingNodes before reading its
		/// content, so a later reference back to it reuses the instance instead of recursing again.
		/// A missing type or id attribute throws, and the public callers catch that. When a
		/// referenced id has no element, the recursive call returns null and null is stored.
		/// </summary>
		static aw_node CreateNode( List<aw_node> existingNodes, XmlNodeList existingNodesXML, XmlNode node_element )
		{
			if ( node_element == null )
				return null;

			string type = node_element.Attributes.GetNamedItem( "type" ).Value;
			string id = node_element.Attributes.GetNamedItem( "id" ).Value;

			aw_node node = new aw_node( type );
			node._temp_internal_id = id;

			existingNodes.Add( node );

			XmlNodeList childNodes = node_element.ChildNodes;

			for ( int i = 0; i < childNodes.Count; i++ )
			{
				XmlNode child_node = childNodes.Item( i );

				// A child element is treated as a node reference when it carries a type attribute
				// or aw_utils.is_node_parameter accepts it for this node type. Its text is the
				// referenced id.
				if ( ( child_node.Attributes != null && child_node.Attributes.GetNamedItem( "type" ) != null ) || aw_utils.is_node_parameter( type, child_node.Name ) )
				{
					aw_node value = FindNode( existingNodes, child_node.FirstChild.Value );
					if ( value == null )
						value = CreateNode( existingNodes, existingNodesXML, FindXmlNode( existingNodesXML, child_node.FirstChild.Value ) );

					node.add_parameter( child_node.Name, value );
				}
				else if ( child_node.Name == "child" )
				{
					aw_node child = FindNode( existingNodes, child_node.FirstChild.Value );
					if ( child == null )
						child = CreateNode( existingNodes, existingNodesXML, FindXmlNode( existingNodesXML, child_node.FirstChild.Value ) );

					node.add_child( child );
				}
				else
				{
					aw_parameter param = new aw_parameter( child_node.Name );
					// An empty element yields an empty value rather than null.
					param._value = child_node.FirstChild?.Value ?? "";

					if ( child_node.Attributes != null )
					{
						for ( int j = 0; j < child_node.Attributes.Count; j++ )
						{
							// Copies every attribute of the element; a repeated name overwrites
							// the earlier one.
							param._attributes[child_node.Attributes[j].Name] = child_node.Attributes[j].Value;
						}
					}

					node.add_parameter( param );
				}
			}

			return node;
		}

		/// <summary>
		/// Fills the table only while it is empty, so later calls return at once.
		/// </summary>
		static void InitStandardMaterials()
		{
			if ( standardMaterials.Count > 0 )
				return;

			List<string> driver = new List<string>();
			driver.Add( "0.0f" );
			standardMaterials["Glass"] = driver;

			driver = new List<string>();
			driver.Add( "13.0f" );
			standardMaterials["Metal - Precious"] = driver;
		}

		/// <summary>
		/// Exact string match; an unknown material gives false.
		/// </summary>
		static bool HasStandardMaterialValue( string material, string value )
		{
			InitStandardMaterials();

			if ( !standardMaterials.ContainsKey( material ) )
				return false;

			return standardMaterials[material].Contains( value );
		}
	}
}
