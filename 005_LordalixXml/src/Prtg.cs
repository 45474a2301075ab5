using System;
using System.IO;
using System.Text;
using System.Xml;
using System.Linq;

namespace Lordalix.Xml
{
  /// <summary>
  /// Holds one sensor reply: the channel results plus a message. Error switches the whole reply to
  /// the error form.
  /// </summary>
  public class Prtg
  {
    public string Text { get; set; }
    public bool Error { get; set; }

    public System.Collections.Generic.List<Result> Results { get; }

    public Prtg(string text)
    {
      Text = text;
      Error = false;
      Results = new System.Collections.Generic.List<Result>();
    }

    public Prtg(string text, bool error) : this(text)
    {
      Error = error;
    }

    public void AddResult(int channelId, long value)
    {
      Results.Add(new Result(channelId, value));
    }

    public void AddResult(int channelId, double value)
    {
      Results.Add(new Result(channelId, value));
    }

    public void AddResult(string channel, long value)
    {
      Results.Add(new Result(channel, value));
    }

    public void AddResult(string channel, double value)
    {
      Results.Add(new Result(channel, value));
    }

    /// <summary>
    /// Writes the result of the sensor script to the given stream in PRTG format. If no stream is given, the output
    /// will be written to the console output.
    /// </summary>
    /// <param name="outStream">Stream to write the output into. Must support writing.</param>
    public void Print(Stream outStream = null)
    {
      // The same encoding goes to the writer and the console, so the XML declaration matches the
      // bytes written.
      Encoding encoding = Encoding.UTF8;

      // if caller does not want to print to the console...
      if (outStream == null)
      {
        outStream = Console.OpenStandardOutput();
        Console.OutputEncoding = Encoding.UTF8;
      }

      // The writer is flushed but never disposed, so a stream passed in by the caller stays open
      // after Print returns.
      XmlWriter xw = new XmlTextWriter(outStream, encoding)
      {
        Formatting = Formatting.Indented,
        Indentation = 2,
        IndentChar = ' '
      };

      xw.WriteStartDocument();
      xw.WriteStartElement("prtg");

      // The error form writes only error and text. Results are left out entirely.
      if (Error)
      {
        xw.WriteStartElement("error");
        xw.WriteString("1");
        xw.WriteEndElement();
        xw.WriteStartElement("text");
        xw.WriteString(Text);
        xw.WriteEndElement();
      }
      else
      {
        try
        {
          // Results without a Time sort before timed ones, because null compares lowest. OrderBy
          // is stable, so ties keep the order they were added in.
          foreach (Result r in Results.OrderBy(x => x.Time))
          {
            r.Print(xw);
          }
          xw.WriteStartElement("text");
          xw.WriteString(Text);
          xw.WriteEndElement();
        }
        catch (Exception ex)
        {
          // If printing any result throws, an error element and the exception message are written
          // in place of the closing text.
          xw.WriteStartElement("error");
          xw.WriteString("1");
          xw.WriteEndElement();
          xw.WriteStartElement("text");
          xw.WriteString(ex.Message);
          xw.WriteEndElement();
        }
      }

      xw.WriteEndElement();
      xw.WriteEndDocument();
      xw.Flush();
    }

    /// <summary>
    /// Returns the serialized output of this sensor script as it would be written to the console.
    /// </summary>
    /// <returns></returns>
    public override string ToString()
    {
      var ms = new MemoryStream();
      Print(ms);
      return Encoding.UTF8.GetString(ms.ToArray());
    }
  }
}
