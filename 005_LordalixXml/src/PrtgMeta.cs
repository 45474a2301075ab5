/*
 * Writes the collected MetaItem entries, or an error flag with Msg, as an indented UTF-8 XML
 * document under a prtg root, to a given stream or to standard output. Each item writes its own
 * item element through the shared writer, and ToString captures the same output in memory.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Xml;

namespace Lordalix.Xml
{
  public class PrtgMeta
  {
    public IList<MetaItem> Items { get; private set; }
    public bool Error { get; set; }
    public string Msg { get; set; }

    public PrtgMeta()
    {
      Items = new List<MetaItem>();
      Error = false;
      Msg = string.Empty;
    }

    public void Print(Stream outStream = null)
    {
      Encoding encoding = Encoding.UTF8;

      // if caller does not want to print to the console...
      if (outStream == null)
      {
        outStream = Console.OpenStandardOutput();
        Console.OutputEncoding = Encoding.UTF8;
      }

      using (XmlWriter xw = new XmlTextWriter(outStream, encoding)
      {
        Formatting = Formatting.Indented,
        Indentation = 2,
        IndentChar = ' '
      })
      {
        xw.WriteStartDocument();
        xw.WriteStartElement("prtg");

        // When Error is set, Items are not written at all, only the error flag and Msg.
        if (Error)
        {
          xw.WriteStartElement("error");
          xw.WriteString("1");
          xw.WriteEndElement();
          xw.WriteStartElement("text");
          xw.WriteString(Msg);
          xw.WriteEndElement();
        }
        else
        {
          foreach (MetaItem r in Items)
          {
            r.Print(xw);
          }
        }

        // The prtg element is never closed explicitly; WriteEndDocument closes it along with any
        // other open elements.
        xw.WriteEndDocument();
        xw.Flush();
      }
    }

    /// <summary>
    /// Returns the serialized output of this sensor script as it would be written to the console.
    /// </summary>
    /// <returns></returns>
    public override string ToString()
    {
      // ToArray still returns the bytes after disposing the writer closes this stream.
      var ms = new MemoryStream();
      Print(ms);
      return Encoding.UTF8.GetString(ms.ToArray());
    }
  }
}
