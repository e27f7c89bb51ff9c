/*
 * Holds ten GTLimit min/max limit pairs, one per measured field, and moves them between a binary
 * EndianStream and a pipe-separated text line. Write and Read visit the fields in one fixed order,
 * so a stream written by Write is read back field for field. getItem fixes the index order 0 to 9
 * that SaveToCsv and LoadFromCsv share. The constructor creates every limit, so no field starts
 * out null.
 */
using System;

namespace AutoGasLib
{
    public class GTGasDataLimit
    {
        public GTLimit Oil;
        public GTLimit Rpm;

        public GTLimit Co;
        public GTLimit Co2;
        public GTLimit O2;
        public GTLimit Hc;
        public GTLimit Nox;
        public GTLimit Lambda;

        public GTLimit SmokeOpacity;
        public GTLimit ATQ;
        /// <summary>
        /// These properties return the very GTLimit objects held by Co, Co2, O2, Lambda, Hc and
        /// Nox, so setting a limit through either name changes both. Write, Read, Clear and Clone
        /// cover them only through the underlying fields.
        /// </summary>
        public GTLimit GasTemperatureX { get { return Co; } }
        public GTLimit Opacity { get { return Co2; } }
        public GTLimit Absorption { get { return O2; } }
        public GTLimit SmokeFastpass { get { return Lambda; } }
        public GTLimit SmokeTurbo { get { return Hc; } }
        public GTLimit SmokeNonTurbo { get { return Nox; } }

        public GTGasDataLimit()
        {
            Init();
        }
        private void Init()
        {
            Oil = new GTLimit(GasFields.OIL);
            Rpm = new GTLimit(GasFields.RPM);
            Co = new GTLimit(GasFields.CO);
            Co2 = new GTLimit(GasFields.CO2);
            O2 = new GTLimit(GasFields.O2);
            Hc = new GTLimit(GasFields.HC);
            Nox = new GTLimit(GasFields.NOX);
            Lambda = new GTLimit(GasFields.LAMBDA);

            SmokeOpacity = new GTLimit(GasFields.SMOKEOPACITY);
            ATQ = new GTLimit(GasFields.ATQ_NUMBER);
        }

        /// <summary>
        /// The order here must match Read exactly: adding, removing or reordering a field in only
        /// one of the two shifts every later limit. The result is always true.
        /// </summary>
        public bool Write(EndianStream stream)
        {
           
            Oil.Write(stream);
            Rpm.Write(stream);
           
            
            Co.Write(stream);
            Co2.Write(stream);
            O2.Write(stream);
            Hc.Write(stream);
            Nox.Write(stream);
            Lambda.Write(stream);

            SmokeOpacity.Write(stream);
            ATQ.Write(stream);
            return true;
        }

        public bool Read(EndianStream stream)
        {
           
            Oil.Read(stream);
            Rpm.Read(stream);

           
            Co.Read(stream);
            Co2.Read(stream);
            O2.Read(stream);
            Hc.Read(stream);
            Nox.Read(stream);
            Lambda.Read(stream);

            SmokeOpacity.Read(stream);
            ATQ.Read(stream);
            return true;
        }

        public void Clear()
        {
            Oil.Clear();
            Rpm.Clear();
           
            
            Co.Clear();
            Co2.Clear();
            O2.Clear();
            Hc.Clear();
            Nox.Clear();
            Lambda.Clear();

            SmokeOpacity.Clear();
            ATQ.Clear();
        }

        /// <summary>
        /// The constructor first builds fresh limits through Init, then each is replaced by the
        /// result of the matching field's Clone. The alias properties need no copying because they
        /// read those fields.
        /// </summary>
        public GTGasDataLimit Clone()
        {
            return new GTGasDataLimit
            {
                Oil = Oil.Clone(),
                Rpm = Rpm.Clone(),
                Co = Co.Clone(),
                Co2 = Co2.Clone(),
                O2 = O2.Clone(),
                Hc = Hc.Clone(),
                Nox = Nox.Clone(),
                Lambda = Lambda.Clone(),
                SmokeOpacity = SmokeOpacity.Clone(),
                ATQ = ATQ.Clone(),
            };
        }

        /// <summary>
        /// Any index outside 0 to 9 returns null, which both CSV methods check for.
        /// </summary>
        public GTLimit getItem(int index)
        {
            GTLimit pItem = null;
            switch (index)
            {
                case 0: pItem = Oil; break;
                case 1: pItem = Rpm; break;
                case 2: pItem = Co; break;
                case 3: pItem = Co2; break;
                case 4: pItem = O2; break;
                case 5: pItem = Hc; break;
                case 6: pItem = Nox; break;
                case 7: pItem = Lambda; break;
                case 8: pItem = SmokeOpacity; break;
                case 9: pItem = ATQ; break;
            }

            return pItem;
        }

        public string SaveToCsv()
        {
            // Only the length of this array is used, to set the loop to ten items.
            string[] names = new string[10];

            GTLimit pItem;
            string data = "";
            // Each item adds "min;max|", so ten items give ten pairs, and the string ends with a
            // trailing "|".
            for (int i = 0; i < names.Length; i++)
            {
                pItem = getItem(i);
                if (pItem == null)
                {
                    data += "0;0";
                }
                else
                {
                    data += pItem.MinLimit.ToString();
                    data += ";";
                    data += pItem.MaxLimit.ToString();
                }
                data += "|";
            }
            return data;
        }

        public static GTGasDataLimit LoadFromCsv(string csvLine)
        {
            string[] fields;
            GTGasDataLimit data = new GTGasDataLimit();
            // A null csvLine throws here. The trailing "|" from SaveToCsv yields an extra empty
            // field, which the length check below skips.
            fields = csvLine.Split('|');
            if (fields.Length == 0) return data;
            for (int i = 0; i < fields.Length; i++)
            {
                string[] limit = fields[i].Split(new char[] { ';' });
                // A field without ";" is skipped, keeping that limit as the constructor made it.
                // The index still advances, so later fields stay matched to their items.
                if (limit.Length <= 1) continue;
                float min, max;
                GTLimit pItem = null;
                try
                {
                    
                    min = Convert.ToSingle(limit[0]);
                    // A value that fails to parse or is above 10000 becomes UNDEFINED. For example
                    // "abc;20000" sets both limits to UNDEFINED, while a negative value is kept.
                    if (min > 10000) min = GTLimit.UNDEFINED;
                }
                catch
                {
                    min = GTLimit.UNDEFINED;
                }
                try
                {
                    max = Convert.ToSingle(limit[1]);
                    if (max > 10000) max = GTLimit.UNDEFINED;
                    
                }
                catch
                {
                    max = GTLimit.UNDEFINED;
                }
                pItem = data.getItem(i);
                if (pItem != null)
                {
                    pItem.MinLimit = min;
                    pItem.MaxLimit = max;
                }
            }
            return data;
        }
    }
}
