/*
 * Defines three choices. Each one pairs a French label with the code XmlSerializer writes for it,
 * "0" to "2", which follow declaration order.
 */
using System.ComponentModel.Composition;
using System.Xml.Serialization;
using CSTB_Data;

namespace BRAROTO_Appoint_Thermodynamique
{
    public enum E_Presence_Resistance_Electrique
    {
		/// <summary>
		/// This is the zero value, so a field that is never set holds Absence_Resistance_Elec.
		/// </summary>
		[CSTB_Data_Enum("Pas de résistance électrique d'appoint")]
		[XmlEnum("0")]
		Absence_Resistance_Elec,

		[CSTB_Data_Enum("Appoint électrique activé jour et nuit")]
		[XmlEnum("1")]
		Jour_Et_Nuit,	

		[CSTB_Data_Enum("Appoint électrique activé de nuit uniquement")]
		[XmlEnum("2")]
		Nuit_Seulement,
    }
}
