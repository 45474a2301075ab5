using System.Collections.Generic;
using System.Xml;

namespace Lordalix.Xml
{
  /// <summary>
  /// A meta item. Contains the hierarchical information of a channel structure.
  ///
  /// Example:
  ///
  /// For a sensor script providing the information of <br/>
  /// - Channel1> Channel1.1 <br/>
  /// - Channel2> Channel2.1 <br/>
  /// - Channel2> Channel2.2 <br/>
  /// <br/>
  /// the sensor script returns three meta.xml <br/>
  ///
  /// {
  ///   'Channel.Name' : 'Channel1.1',
  ///   'Parent.Name'  : 'Channel1'
  ///   'Channel.Unit' : 'One'
  /// }
  /// {
  ///   'Channel.Name' : 'Channel2.1',
  ///   'Parent.Name'  : 'Channel2'
  ///   'Channel.Unit' : 'One'
  /// }
  /// {
  ///   'Channel.Name' : 'Channel2.2',
  ///   'Parent.Name'  : 'Channel2'
  ///   'Channel.Unit' : 'One'
  /// }
  /// </summary>
  public class MetaItem
  {
    /// <summary>
    /// Holds the information of a channel
    /// </summary>
    public IDictionary<string, string> Properties { get; private set; }

    /// <summary>
    /// Starts with no properties, so Print writes an empty item element until entries are added.
    /// </summary>
    public MetaItem()
    {
      Properties = new Dictionary<string, string>();
    }

    /// <summary>
    /// Print this item as xml
    /// </summary>
    /// <param name="xw">XmlWriter to process</param>
    public void Print(XmlWriter xw)
    {
      // Each dictionary key becomes an element name, so keys must be valid XML names. Values are
      // escaped as text. The order of the child elements follows the dictionary's enumeration
      // order.
      xw.WriteStartElement("item");
      foreach (KeyValuePair<string, string> kv in Properties)
      {
        xw.WriteStartElement(kv.Key);
        xw.WriteString(kv.Value);
        xw.WriteEndElement();
      }
      xw.WriteEndElement();
    }
  }
}
