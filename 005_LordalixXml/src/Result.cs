using System;
using System.Globalization;
using System.Xml;

namespace Lordalix.Xml
{
  /// <summary>
  /// Defines the decimal mode of a value to be displayed in the PRTG user interface.
  /// </summary>
  public enum DecimalModeType
  {
    /// <summary>
    /// No explicit mode given. Default behavior.
    /// </summary>
    Undefined = 0,

    /// <summary>
    /// PRTG will show as many decimal digits as required to show meaningful results
    /// </summary>
    Auto = 1,

    /// <summary>
    /// PRTG will show all decimal digits.
    /// </summary>
    All = 2
  }

  /// <summary>
  /// Defines the PRTG result mode.
  /// </summary>
  public enum ModeType
  {
    /// <summary>
    /// No explicit mode given. Default behavior.
    /// </summary>
    Undefined = 0,

    /// <summary>
    /// <para>
    /// Absolute values, for example temperature in &#176;C. The sensor will show the actual value as read at the moment of
    /// measurement. This is the default value if the &lt;mode&gt; element is omitted.
    /// </para>
    /// </summary>
    Absolute = 1,

    /// <summary>
    /// Difference. The sensor receives a counter value and shows the difference after subtracting the last value. This is
    /// useful for absolute counters such as interface traffic counters.
    /// </summary>
    Difference = 2
  }

  /// <summary>
  /// Defines the unit of a value to be displayed in the PRTG user interface.
  /// </summary>
  public enum SizeType
  {
    /// <summary>
    /// No explicit unit given. Default behavior.
    /// </summary>
    Undefined = 0,

    /// <summary>
    /// Value will be shown in One.
    /// </summary>
    One = 1,

    /// <summary>
    /// Value will be shown in Kilo.
    /// </summary>
    Kilo = 2,

    /// <summary>
    /// Value will be shown in Mega.
    /// </summary>
    Mega = 3,

    /// <summary>
    /// Value will be shown in Giga.
    /// </summary>
    Giga = 4,

    /// <summary>
    /// Value will be shown in Tera.
    /// </summary>
    Tera = 5,

    /// <summary>
    /// Value will be shown in Byte.
    /// </summary>
    Byte = 6,

    /// <summary>
    /// Value will be shown in KiloByte.
    /// </summary>
    KiloByte = 7,

    /// <summary>
    /// Value will be shown in MegaByte.
    /// </summary>
    MegaByte = 8,

    /// <summary>
    /// Value will be shown in GigaByte.
    /// </summary>
    GigaByte = 9,

    /// <summary>
    /// Value will be shown in TeraByte.
    /// </summary>
    TeraByte = 10,

    /// <summary>
    /// Value will be shown in Bit.
    /// </summary>
    Bit = 11,

    /// <summary>
    /// Value will be shown in KiloBit.
    /// </summary>
    KiloBit = 12,

    /// <summary>
    /// Value will be shown in MegaBit.
    /// </summary>
    MegaBit = 13,

    /// <summary>
    /// Value will be shown in GigaBit.
    /// </summary>
    GigaBit = 14,

    /// <summary>
    /// Value will be shown in TeraBit.
    /// </summary>
    TeraBit = 15
  }

  /// <summary>
  /// Defines the time base for a speed value to be displayed in the PRTG user interface.
  /// </summary>
  public enum SpeedTimeType
  {
    /// <summary>
    /// No explicit unit given. Default behavior.
    /// </summary>
    Undefined = 0,

    /// <summary>
    /// Value will be shown in Seconds.
    /// </summary>
    Second = 1,

    /// <summary>
    /// Value will be shown in Minutes.
    /// </summary>
    Minute = 2,

    /// <summary>
    /// Value will be shown in Hours.
    /// </summary>
    Hour = 3,

    /// <summary>
    /// Value will be shown in Days.
    /// </summary>
    Day = 4
  }

  /// <summary>
  /// Defines the unit of a value to be displayed in the PRTG user interface.
  /// </summary>
  public enum UnitType
  {
    /// <summary>
    /// No explicit unit given. Default behavior.
    /// </summary>
    Undefined = 0,

    /// <summary>
    /// Values to be displayed as bandwidth values.
    /// </summary>
    BytesBandwidth = 1,

    /// <summary>
    /// Values to be displayed in bytes (memory format). Displayed bytes depend on the data collected (e.g., in Bytes,
    /// KByte, MByte, and so on).
    /// </summary>
    BytesMemory = 2,

    /// <summary>
    /// Values to be displayed in bytes (disk format). Displayed bytes will depend on which data was collected (i.e., in
    /// bytes, KByte, MByte, and so on).
    /// </summary>
    BytesDisk = 3,

    /// <summary>
    /// Values to be displayed in Temperature values, e.g., in &#176;C.
    /// </summary>
    Temperature = 4,

    /// <summary>
    /// Values are displayed as percent values (e.g., 99%)
    /// </summary>
    Percent = 5,

    /// <summary>
    /// Values are displayed as timing values (e.g., 200 ms = 0.2 seconds).
    /// </summary>
    TimeResponse = 6,

    /// <summary>
    /// Values are displayed as timing values (e.g., 200 secs = 3 mins, 20 secs).
    /// </summary>
    TimeSeconds = 7,

    /// <summary>
    /// Values displayed with a user-defined unit label, e.g., Watt.
    /// </summary>
    Custom = 8,

    /// <summary>
    /// An integer value. Values displayed without decimal values in PRTG.
    /// </summary>
    Count = 9,

    /// <summary>
    /// Values are represented as percentage. PRTG will convert the value between 0 and 1 into a percentage, e.g., the
    /// value 0.85 will be shown as 85%.
    /// </summary>
    CPU = 10,

    /// <summary>
    /// Values are displayed as a measure of data as bytes.
    /// </summary>
    BytesFile = 11,

    /// <summary>
    /// Values are displayed as a storage speed, e.g., 100 KB/s.
    /// </summary>
    SpeedDisk = 12,

    /// <summary>
    /// Values are displayed as a network speed, e.g., 100 KBit/s.
    /// </summary>
    SpeedNet = 13,

    /// <summary>
    /// Values are displayed as timing values (e.g., 200 hours).
    /// </summary>
    TimeHours = 14
  }

  /// <summary>
  /// The &lt;result&gt; block defines one value of the output that the sensor returns to the Probe. Multiple value
  /// channels will be supported by the sensor on the PRTG core server side, graphs and reports are created for each value
  /// channel by default.
  /// </summary>
  public class Result
  {
    /// <summary>
    /// At most one of these fields holds a value, because each setter clears the other when it is
    /// given a non-null value.
    /// </summary>
    private long? _intValue;
    private double? _floatValue;

    /// <summary>
    /// <para>
    /// Define a name for the channel. No spaces are allowed in the channel name. If you use spaces, the PRTG probe will
    /// automatically trim those spaces, causing undefined behavior. The name will not be displayed in PRTG, but it must be
    /// unique and preferably is meaningful to let you identify the channel later:
    /// </para>
    /// <para>
    /// The value must only be defined if ChannelId is not set. It isn't allowed to set Channel and ChannelId.
    /// </para>
    /// <para>
    /// Important: The name is case-insensitive when processed in PRTG later. As a good practice every channel should get a
    /// unique name when accessed without regard to character case.
    /// </para>
    /// </summary>
    public string Channel { get; set; }

    /// <summary>
    /// Define a numeric Id for the channel. This is the numeric Id that is also assigned by PRTG itself when it creates the
    /// channel for the first time.
    /// </summary>
    /// <remarks>
    /// The value must only be defined if Channel is not set. It isn't allowed to set Channel and ChannelId.
    /// </remarks>
    public int? ChannelId { get; set; }

    /// <summary>
    /// The time for which the measurement is valid. This parameter is optional. If PRTG receives no time it uses the
    /// current system time.
    /// </summary>
    public DateTime? Time { get; set; }

    /// <summary>
    /// Integer value of the measurement. This is a required parameter.
    /// </summary>
    public long? IntValue
    {
      get => _intValue;

      set
      {
        // Assigning null clears only this field. A float value already stored is kept.
        _intValue = value;
        // make sure to use only either IntValue or FloatValue
        if (value != null) _floatValue = null;
      }
    }

    /// <summary>
    /// Float value of the measurement. This is a required parameter.
    /// </summary>
    public double? FloatValue
    {
      get => _floatValue;

      set
      {
        // Assigning null clears only this field. An integer value already stored is kept.
        _floatValue = value;
        // make sure to use only either IntValue or FloatValue
        if (value != null) _intValue = null;
      }
    }

    /// <summary>
    /// Defines the unit for the result in the PRTG graphs.
    /// </summary>
    public UnitType Unit { get; set; }

    /// <summary>
    /// Defines a user-defined unit for the result in the PRTG graphs. This element has higher priority than UnitType and
    /// thus will always override it. Certain restrictions apply:
    /// <para>1. You can only define a CustomUnit without a UnitType.</para>
    /// <para>
    /// 2. If UnitType say Custom and you want to use CustomUnit, it will be shown in the values lists within the PRTG
    /// configuration.
    /// </para>
    /// </summary>
    public string CustomUnit { get; set; }

    /// <summary>
    /// Defines a Value Lookup file (*.ovl) that PRTG will use to display status information for the sensor value in the
    /// PRTG user interface. Note that this works only if you define &lt;unit&gt; custom.
    /// </summary>
    public string ValueLookup { get; set; }

    /// <summary>
    /// Defines the size for the speed metrics. For example If the script raw data is bits per seconds, and the script wants
    /// the unit for the readings of the sensor to be in kilobits instead of bits, this element can be set to the appropriate
    /// value. This works when &lt;unit&gt; is set to the speedsize value.
    /// </summary>
    public SizeType SpeedSize { get; set; }

    /// <summary>
    /// Defines the size for the volume metrics. For example If the script raw data is bits, and the script wants the unit
    /// for the readings of the sensor to be in kilobits instead of bits, this element can be set to the appropriate value.
    /// This works when &lt;unit&gt; is set to the speedsize value.
    /// </summary>
    public SizeType VolumeSize { get; set; }

    /// <summary>
    /// Defines the time base for speed metrics. For example, if the script raw data is in bits seconds, and the script
    /// wants the unit for the readings of the sensor to be in bits/second instead of bits, this element can be set to the
    /// appropriate value. This works when unit is set to the speedsize value.
    /// </summary>
    public SpeedTimeType SpeedTime { get; set; }

    /// <summary>
    /// Defines the PRTG Result mode.
    /// </summary>
    public ModeType Mode { get; set; }

    /// <summary>
    /// Defines the result decimal mode to be shown in the PRTG user interface.
    /// </summary>
    public DecimalModeType DecimalMode { get; set; }

    /// <summary>
    /// If lower warning and upper warning are defined in the sensor and &lt;warning&gt; is set to 1, then the result will
    /// put the sensor into warning state. If not, the sensor will be set to error state.
    /// </summary>
    public bool Warning { get; set; }

    /// <summary>
    /// Set to true to show the channel in graphs. False to hide it in graphs.
    /// </summary>
    public bool ShowChart { get; set; }

    /// <summary>
    /// Set to true to show the channel in the values list in Table view. False to hide it in the values list in Table view.
    /// </summary>
    public bool ShowTable { get; set; }

    /// <summary>
    /// Set to true to hide the channel in graphs. False to show it in graphs.
    /// </summary>
    public bool ShowChartFalse { get; set; }

    /// <summary>
    /// Set to true to hide the channel in the values list in Table view. False to show it in the values list in Table view.
    /// </summary>
    public bool ShowTableFalse { get; set; }

    /// <summary>
    /// Sensor value that will trigger an Error when limitmode is set to 1 and the sensor value is higher than these limits.
    /// </summary>
    public double? LimitMaxError { get; set; }

    /// <summary>
    /// Sensor value that will trigger a Warning when limitmode is set to 1 and the sensor value is higher than these
    /// limits.
    /// </summary>
    public double? LimitMaxWarning { get; set; }

    /// <summary>
    /// Sensor value that will trigger an Error when limitmode is set to 1 and the sensor value is lower than these limits.
    /// </summary>
    public double? LimitMinError { get; set; }

    /// <summary>
    /// Sensor value that will trigger a Warning when limitmode is set to 1 and the sensor value is lower than these
    /// limits.
    /// </summary>
    public double? LimitMinWarning { get; set; }

    /// <summary>
    /// The message displayed on the sensor page when the sensor is in &quot;error&quot; state.
    /// </summary>
    public string LimitErrorMsg { get; set; }

    /// <summary>
    /// The message displayed on the sensor page when the sensor is in &quot;warning&quot; state.
    /// </summary>
    public string LimitWarningMsg { get; set; }

    /// <summary>
    /// Defines whether to use the limits to control the sensor state or not.
    /// </summary>
    public bool LimitMode { get; set; }

    /// <summary>
    /// Every public constructor chains here. All options start unset, and the caller then sets only
    /// Channel or ChannelId plus one value.
    /// </summary>
    private Result()
    {
      Channel = null;
      ChannelId = null;
      Time = null;
      IntValue = null;
      FloatValue = null;
      Unit = UnitType.Undefined;
      CustomUnit = null;
      SpeedSize = SizeType.Undefined;
      VolumeSize = SizeType.Undefined;
      SpeedTime = SpeedTimeType.Undefined;
      Mode = ModeType.Undefined;
      DecimalMode = DecimalModeType.Undefined;
      Warning = false;
      ShowChart = false;
      ShowTable = false;
      ShowChartFalse = false;
      ShowTableFalse = false;
      LimitMaxError = null;
      LimitMaxWarning = null;
      LimitMinError = null;
      LimitMinWarning = null;
      LimitErrorMsg = null;
      LimitWarningMsg = null;
      LimitMode = false;
    }

    private Result(string channel) : this()
    {
      Channel = channel;
    }

    private Result(int channelId) : this()
    {
      ChannelId = channelId;
    }

    /// <summary>
    /// Initialize the required <see cref="Channel"/> and <see cref="IntValue"/>.
    /// </summary>
    /// <param name="channel"></param>
    /// <param name="value"></param>
    public Result(string channel, long value) : this(channel)
    {
      IntValue = value;
    }

    /// <summary>
    /// Initialize the required <see cref="Channel"/> and <see cref="FloatValue"/>.
    /// </summary>
    /// <param name="channel"></param>
    /// <param name="value"></param>
    public Result(string channel, double value) : this(channel)
    {
      FloatValue = value;
    }

    /// <summary>
    /// Initialize the required <see cref="ChannelId"/> and <see cref="IntValue"/>.
    /// </summary>
    /// <param name="channelId"></param>
    /// <param name="value"></param>
    public Result(int channelId, long value) : this(channelId)
    {
      IntValue = value;
    }

    /// <summary>
    /// Initialize the required <see cref="ChannelId"/> and <see cref="FloatValue"/>.
    /// </summary>
    /// <param name="channelId"></param>
    /// <param name="value"></param>
    public Result(int channelId, double value) : this(channelId)
    {
      FloatValue = value;
    }

    /// <summary>
    /// Validates the <see cref="Result"/>.
    /// </summary>
    /// <exception cref="ArgumentException"></exception>
    private void Validate()
    {
      // Difference mode accepts only integer values. A float value is rejected, and the message
      // names the channel.
      if (Mode == ModeType.Difference)
      {
        if (FloatValue != null)
        {
          string msg = "";
          if (!string.IsNullOrEmpty(Channel)) msg = "On " + Channel + ": ";
          // When both Channel and ChannelId are set, the message shows the id because it is
          // assigned last.
          if (ChannelId != null) msg = "On " + ChannelId + ": ";
          msg += "ModeType.Difference can not be combined with float values.";
          throw new ArgumentException(msg);
        }
      }
    }

    /// <summary>
    /// Writes the result as XML to the given <see cref="XmlWriter"/>.
    /// </summary>
    /// <param name="xw">XmlWriter to write to. Must not be <code>null</code>.</param>
    public void Print(XmlWriter xw)
    {
      Validate();

      // The fixed en-US culture keeps "." as the decimal separator whatever the machine culture
      // is. For example, 1.5 is written as "1.5", not "1,5".
      IFormatProvider en = new CultureInfo("en-US");

      xw.WriteStartElement("result");

      // Unit, display and limit options are written only for named channels. A result that has
      // only a ChannelId carries just the id, mode, warning, value, time and float elements.
      if (Channel != null)
      {
        xw.WriteStartElement("channel");
        xw.WriteString(Channel);
        xw.WriteEndElement();
        if (!Unit.Equals(UnitType.Undefined))
        {
          xw.WriteStartElement("unit");
          // Enum names are written as they stand. For example, UnitType.BytesBandwidth becomes
          // "BytesBandwidth".
          xw.WriteString(Unit.ToString());
          xw.WriteEndElement();
        }

        // CustomUnit and ValueLookup are emitted only when Unit is Custom. With any other unit
        // they are dropped without notice.
        if (!string.IsNullOrEmpty(CustomUnit) && Unit.Equals(UnitType.Custom))
        {
          xw.WriteStartElement("customunit");
          xw.WriteString(CustomUnit);
          xw.WriteEndElement();
        }

        if (!string.IsNullOrEmpty(ValueLookup) && Unit.Equals(UnitType.Custom))
        {
          xw.WriteStartElement("valuelookup");
          xw.WriteString(ValueLookup);
          xw.WriteEndElement();
        }

        if (!SpeedSize.Equals(SizeType.Undefined))
        {
          xw.WriteStartElement("speedsize");
          xw.WriteString(SpeedSize.ToString());
          xw.WriteEndElement();
        }

        if (!VolumeSize.Equals(SizeType.Undefined))
        {
          xw.WriteStartElement("volumesize");
          xw.WriteString(VolumeSize.ToString());
          xw.WriteEndElement();
        }

        if (!SpeedTime.Equals(SpeedTimeType.Undefined))
        {
          xw.WriteStartElement("speedtime");
          xw.WriteString(SpeedTime.ToString());
          xw.WriteEndElement();
        }

        if (!DecimalMode.Equals(DecimalModeType.Undefined))
        {
          xw.WriteStartElement("decimalmode");
          xw.WriteString(DecimalMode.ToString());
          xw.WriteEndElement();
        }

        // ShowChart and ShowChartFalse are separate flags, and each one writes its own showchart
        // element.
        if (ShowChart)
        {
          xw.WriteStartElement("showchart");
          xw.WriteString("1");
          xw.WriteEndElement();
        }

        if (ShowTable)
        {
          xw.WriteStartElement("showtable");
          xw.WriteString("1");
          xw.WriteEndElement();
        }

        if (ShowChartFalse)
        {
          xw.WriteStartElement("showchart");
          xw.WriteString("0");
          xw.WriteEndElement();
        }

        if (ShowTableFalse)
        {
          xw.WriteStartElement("showtable");
          xw.WriteString("0");
          xw.WriteEndElement();
        }

        // Each limit is written only when it is set. A null limit leaves the element out rather
        // than writing 0.
        if (LimitMaxError != null)
        {
          xw.WriteStartElement("limitmaxerror");
          xw.WriteString(((double)LimitMaxError).ToString(en));
          xw.WriteEndElement();
        }

        if (LimitMaxWarning != null)
        {
          xw.WriteStartElement("limitmaxwarning");
          xw.WriteString(((double)LimitMaxWarning).ToString(en));
          xw.WriteEndElement();
        }

        if (LimitMinError != null)
        {
          xw.WriteStartElement("limitminerror");
          xw.WriteString(((double)LimitMinError).ToString(en));
          xw.WriteEndElement();
        }

        if (LimitMinWarning != null)
        {
          xw.WriteStartElement("limitminwarning");
          xw.WriteString(((double)LimitMinWarning).ToString(en));
          xw.WriteEndElement();
        }

        if (LimitErrorMsg != null)
        {
          xw.WriteStartElement("limiterrormsg");
          xw.WriteString(LimitErrorMsg);
          xw.WriteEndElement();
        }

        if (LimitWarningMsg != null)
        {
          xw.WriteStartElement("limitwarningmsg");
          xw.WriteString(LimitWarningMsg);
          xw.WriteEndElement();
        }

        if (LimitMode)
        {
          xw.WriteStartElement("limitmode");
          xw.WriteString("1");
          xw.WriteEndElement();
        }
      }

      // ChannelId is written whether or not Channel is set. When both are set, both elements
      // appear.
      if (ChannelId != null)
      {
        xw.WriteStartElement("channelid");
        xw.WriteString(ChannelId.ToString());
        xw.WriteEndElement();
      }

      if (!Mode.Equals(ModeType.Undefined))
      {
        xw.WriteStartElement("mode");
        xw.WriteString(Mode.ToString());
        xw.WriteEndElement();
      }

      if (Warning)
      {
        xw.WriteStartElement("warning");
        xw.WriteString("1");
        xw.WriteEndElement();
      }

      xw.WriteStartElement("value");
      // IntValue takes precedence. If neither value is set, casting the null FloatValue throws
      // InvalidOperationException, which Prtg.Print turns into an error reply.
      xw.WriteString(IntValue != null ? IntValue.ToString() : ((double)FloatValue).ToString(en));
      xw.WriteEndElement();

      if (Time != null)
      {
        xw.WriteStartElement("time");
        // Time is written as an OLE Automation date in UTC: days since 30 Dec 1899, with the time
        // of day as the fraction. For example, 1 Jan 2000 12:00 UTC gives 36526.5. A DateTime of
        // unspecified kind is treated as local time before the conversion.
        xw.WriteString(((DateTime)Time).ToUniversalTime().ToOADate().ToString(en));
        xw.WriteEndElement();
      }

      // The float flag marks the value as floating point. It is left out for integer values.
      if (FloatValue != null)
      {
        xw.WriteStartElement("float");
        xw.WriteString("1");
        xw.WriteEndElement();
      }

      xw.WriteEndElement();
    }
  }
}
