/*
 * Holds plain data for gas test setup and results: per-gas minimum and maximum limits, smoke test
 * settings, Wi-Fi and TCP/IP settings, result flags and graph points. GTLimit and GTResultType
 * serialize themselves to an EndianStream through matching Write and Read pairs, so each Read must
 * take fields in exactly the order its Write put them. A limit marks an unset bound with a
 * sentinel value, and formatting, validity checks and unit conversions all carry that sentinel
 * through unchanged.
 */
using System;
using System.Collections.Generic;

namespace AutoGasLib
{
    /// <summary>
    /// One gas type with an optional lower and upper bound; either bound may be unset (UNDEFINED)
    /// on its own.
    /// </summary>
    public class GTLimit
    {
        public GasFields type;
        public float MinLimit;
        public float MaxLimit;

        public GTLimit()
        {
            Clear();
            this.type = GasFields.UNDEF;
        }

        public GTLimit(GasFields type)
        {
            Clear();
            this.type = type;
        }

        /// <summary>
        /// Writes the type as one byte followed by MinLimit and MaxLimit as singles, in the byte
        /// order the EndianStream applies. Returns true without reporting stream errors.
        /// </summary>
        public bool Write(EndianStream stream)
        {
            stream.WriteByte((byte)type);
            stream.WriteSingle(MinLimit);
            stream.WriteSingle(MaxLimit);
            return true;
        }

        /// <summary>
        /// Mirrors Write field for field. Any byte value is cast to GasFields without a range
        /// check.
        /// </summary>
        public bool Read(EndianStream stream)
        {
            type = (GasFields)stream.ReadByte();
            MinLimit = stream.ReadSingle();
            MaxLimit = stream.ReadSingle();
            return true;
        }

        static public int MINTYPE = 0x00;
        static public int MAXTYPE = 0x01;
        /// <summary>
        /// Marks an unset bound. Every test in this class is exact float equality against it, so
        /// only a value assigned from this constant counts as unset.
        /// </summary>
        static public float UNDEFINED = -32000.0f;

        public string Format
        {
            get { return GasTestType.GetFormat(type); }
        }

        public GasFields Type
        {
            get { return type; }
        }

        public string Title
        {
            get { return GasTestType.GetTitle(type); }
        }

        public string Unit
        {
            get { return GasTestType.GetUnit(type); }
        }

        /// <summary>
        /// Resets only the bounds; the gas type is kept.
        /// </summary>
        public void Clear()
        {
            MinLimit = UNDEFINED;
            MaxLimit = UNDEFINED;
        }

        public string MinToString()
        {
            return PrintValue(MinLimit);
        }

        public string MaxToString()
        {
            return PrintValue(MaxLimit);
        }

        public string PrintValue(float v)
        {
            return PrintValue(v, false);
        }

        /// <summary>
        /// An unset bound prints as "-". Otherwise the value is formatted with the type's format
        /// from GasTestType, and the unit is appended after a space when showUnit is true.
        /// </summary>
        public string PrintValue(float v, bool showUnit)
        {
            string s = "-";
            if (v != UNDEFINED)
            {
                s = v.ToString(Format);
                if (showUnit)
                {
                    s += " " + Unit;
                }
            }
            return s;
        }

        /// <summary>
        /// All fields are value types, so the copy shares no state with this instance.
        /// </summary>
        public GTLimit Clone()
        {
            GTLimit l = new GTLimit(GasFields.UNDEF);
            l.type = this.type;
            l.MinLimit = this.MinLimit;
            l.MaxLimit = this.MaxLimit;
            return l;
        }

        /// <summary>
        /// Getter that returns true if the gas limit has a valid limit defined
        /// </summary>
        public bool IsValid
        {
            get
            {
                // Valid as soon as either bound is set; for example Min unset and Max 5 gives
                // true.
                if ((MinLimit == UNDEFINED) && (MaxLimit == UNDEFINED))
                    return false;
                return true;
            }
        }

        /// <summary>
        /// Builds a CO_PPM limit from a percent limit through Units.GasPercentToPPM. An unset bound
        /// stays UNDEFINED instead of being converted into a meaningless number. The input is not
        /// modified, and its type is not checked.
        /// </summary>
        static public GTLimit NewCoToCoPPM(GTLimit co)
        {
            GTLimit l = new GTLimit(GasFields.CO_PPM);
            l.MaxLimit = co.MaxLimit;
            l.MinLimit = co.MinLimit;
            if (l.MinLimit != UNDEFINED)
            {
                l.MinLimit = Units.GasPercentToPPM(l.MinLimit);
            }
            if (l.MaxLimit != UNDEFINED)
            {
                l.MaxLimit = Units.GasPercentToPPM(l.MaxLimit);
            }
            return l;
        }

        /// <summary>
        /// Same pattern as NewCoToCoPPM: opacity bounds become absorption through
        /// Opacity.ToAbsorption with Units.EOPL_215_UNFILTERED, and unset bounds pass through
        /// unchanged.
        /// </summary>
        static public GTLimit NewOpacityToAbsorp(GTLimit opacity)
        {
            GTLimit l = new GTLimit(GasFields.SMOKEABSORPTION);
            l.MinLimit = opacity.MinLimit;
            l.MaxLimit = opacity.MaxLimit;
            if (l.MinLimit != UNDEFINED)
            {
                l.MinLimit = Opacity.ToAbsorption(l.MinLimit, Units.EOPL_215_UNFILTERED);
            }
            if (l.MaxLimit != UNDEFINED)
            {
                l.MaxLimit = Opacity.ToAbsorption(l.MaxLimit, Units.EOPL_215_UNFILTERED);
            }
            return l;
        }
    }

    public class GTSmokeConfig
    {
        public SmokeUnit unit;
        public bool fastTest;
        public byte temperatureLimit;
        public Absorption limitNonTurbo;
        public Absorption limitTurbo;
        public Absorption limitFastPass;
        public Absorption limitRPC1;   
        public Absorption limitRPC2;   
        public Absorption limitRPC3;   
        public Absorption limitRPC4;   

        /// <summary>
        /// Allocates every Absorption so that no limit field is ever null after construction.
        /// </summary>
        public GTSmokeConfig()
        {
            unit = SmokeUnit.Undefined;
            fastTest = false;
            temperatureLimit = 0;
            limitNonTurbo = new Absorption();
            limitTurbo = new Absorption();
            limitFastPass = new Absorption();
            limitRPC1 = new Absorption();
            limitRPC2 = new Absorption();
            limitRPC3 = new Absorption();
            limitRPC4 = new Absorption();
        }
    }

    public class WiFiConfig
    {
        public WiFiModes mode;
        public AuthTypes auth;
        public string ssid;
        public string wifipassword;
        public int wifichannel;

        /// <summary>
        /// Defaults to access-point mode with WPA on channel 1, with an empty SSID and password.
        /// </summary>
        public WiFiConfig()
        {
            mode = WiFiModes.AP;
            auth = AuthTypes.WPA;
            ssid = "";
            wifipassword = "";
            wifichannel = 1;
        }
    }

    public class TCPIPConfig
    {
        public string ip;
        public string ipmask;
        public string gw;
        public string port;

        /// <summary>
        /// All fields start as empty strings rather than null. Nothing here parses or checks them.
        /// </summary>
        public TCPIPConfig()
        {
            ip = "";
            ipmask = "";
            gw = "";
            port = "";
        }
    }

    public class GTResultType
    {
        public GTResult Overall;
        public GTResult SmokeLevel;
        public GTResult SmokeLevel2;
        public GTResult IdleSpeed;
        public GTResultItem Idle;
        public GTResultItem FastIdle;
        public GTResultItem FastIdle2;

        public GTResultType()
        {
            // The items must exist before Clear runs, because Clear calls Clear on each of them;
            // calling it first would throw a NullReferenceException.
            Idle = new GTResultItem();
            FastIdle = new GTResultItem();
            FastIdle2 = new GTResultItem();
            Clear();
        }

        public void Clear()
        {
            Overall = GTResult.UNKNOWN;
            SmokeLevel = GTResult.UNKNOWN;
            SmokeLevel2 = GTResult.UNKNOWN;
            IdleSpeed = GTResult.UNKNOWN;
            Idle.Clear();
            FastIdle.Clear();
            FastIdle2.Clear();
        }

        /// <summary>
        /// Layout: four result bytes (Overall, SmokeLevel, SmokeLevel2, IdleSpeed), then the Idle,
        /// FastIdle and FastIdle2 items. Read below must follow the same order.
        /// </summary>
        public bool Write(EndianStream stream)
        {
            stream.WriteByte((byte)Overall);
            stream.WriteByte((byte)SmokeLevel);
            stream.WriteByte((byte)SmokeLevel2);
            stream.WriteByte((byte)IdleSpeed);
            Idle.Write(stream);
            FastIdle.Write(stream);
            FastIdle2.Write(stream);
            return true;
        }

        public bool Read(EndianStream stream)
        {
            Overall = (GTResult)stream.ReadByte();
            SmokeLevel = (GTResult)stream.ReadByte();
            SmokeLevel2 = (GTResult)stream.ReadByte();
            IdleSpeed = (GTResult)stream.ReadByte();
            Idle.Read(stream);
            FastIdle.Read(stream);
            FastIdle2.Read(stream);
            return true;
        }
    }

    public class GTGraphData
    {
        public List<GTGasData> points;
        public GTGasData max;
        public GTGasData min;

        /// <summary>
        /// Starts with an empty point list and fresh min and max entries, so none of the fields is
        /// null.
        /// </summary>
        public GTGraphData()
        {
            points = new List<GTGasData>();
            max = new GTGasData();
            min = new GTGasData();
        }
    }
}
