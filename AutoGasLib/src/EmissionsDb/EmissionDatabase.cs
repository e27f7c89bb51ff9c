/*
 * Keeps a three-level tree of vehicle makes, models and series, each series holding idle and
 * fast-idle emission limits. It moves that tree between a tab-separated text file, a WinForms
 * TreeView and a packed binary file. LoadFromCsv fills the tree line by line and matches every
 * level by a key that SimplifyText derives from the title, so differences in case or in the listed
 * accents do not create duplicates. Add and the Remove overloads edit the tree in memory; the
 * Remove overloads set RequireSave, which Refresh checks before writing back through SaveToCsv to
 * the file last loaded. CompileToBinary loads a text file into a fresh instance and writes it
 * twice, so that each table can hold the file offsets of the tables and 20-byte limit records that
 * follow it.
 */
using System;
using System.IO;
using System.Text;
using System.Collections.Generic;
using System.Windows.Forms;

namespace EmissionsDb
{
	/// <summary>
	/// Pairs the limits checked at idle with those checked at fast idle; IsValid is false only for
	/// an instance from the parameterless constructor until loadDefaults runs, since every other
	/// constructor sets it true.
	/// </summary>
	public class TestCondition
	{
		public AutoGasLib.GTGasDataLimit idle;
		public AutoGasLib.GTGasDataLimit fastIdle;
		public int address;

		bool isValid;
		public TestCondition() {
			isValid = false;
			idle = new AutoGasLib.GTGasDataLimit();
			fastIdle = new AutoGasLib.GTGasDataLimit();
			address = 0;
		}
		public TestCondition Clone() {
			// Builds a new condition whose limits come from GTGasDataLimit.Clone, together with
			// the same isValid flag and address.
			return new TestCondition() { isValid = this.isValid, idle = this.idle.Clone(), fastIdle = this.fastIdle.Clone(), address = this.address };
		}
		public bool IsValid { get { return isValid; } }
		/// <summary>
		/// Reads the legacy column layout starting at index: ten numeric columns in the order idle
		/// CO max, idle RPM min and max, fast CO max, fast HC max, lambda min and max, fast RPM min
		/// and max, oil min, then an optional ATQ max. With index 4, as LoadFromCsv passes, columns
		/// 4 to 13 are required and column 14 is the ATQ.
		/// </summary>
		public TestCondition(string[] array, int index) {
			isValid = true;
			idle = new AutoGasLib.GTGasDataLimit();
			fastIdle = new AutoGasLib.GTGasDataLimit();
			idle.Co.MaxLimit =  Convert.ToSingle(array[index]); index++;
			idle.Rpm.MinLimit = Convert.ToSingle(array[index]); index++;
			idle.Rpm.MaxLimit = Convert.ToSingle(array[index]); index++;

			fastIdle.Co.MaxLimit =  Convert.ToSingle(array[index]); index++;
			fastIdle.Hc.MaxLimit = Convert.ToSingle(array[index]); index++;			
			fastIdle.Lambda.MinLimit = Convert.ToSingle(array[index]); index++;
			fastIdle.Lambda.MaxLimit = Convert.ToSingle(array[index]); index++;
			fastIdle.Rpm.MinLimit = Convert.ToSingle(array[index]); index++;		
			fastIdle.Rpm.MaxLimit = Convert.ToSingle(array[index]); index++;		

			// Oil must parse as a whole number from 0 to 255 or Convert.ToByte throws, and that
			// exception is not caught here; fast idle takes the same oil minimum.
			idle.Oil.MinLimit = Convert.ToByte(array[index]); index++;
			fastIdle.Oil.MinLimit = idle.Oil.MinLimit;
			// A missing or unparsable ATQ column is swallowed, so a 14-column row loads with ATQ
			// left at its default, and fast idle copies ATQ only when the read succeeded.
			try{
				idle.ATQ.MaxLimit = Convert.ToByte(array[index]); index++;
				fastIdle.ATQ.MaxLimit = idle.ATQ.MaxLimit;
			}catch{}
			address = 0;
		}
		/// <summary>
		/// Reads the form ToCsvLine writes: field 0 holds the idle limits and field 1 the fast-idle
		/// limits, each decoded by GTGasDataLimit.LoadFromCsv. Fewer than two fields leaves freshly
		/// created limits but still reports IsValid.
		/// </summary>
		public TestCondition(string csvline, string sepChar) {
			isValid = true;
			idle = new AutoGasLib.GTGasDataLimit();
			fastIdle = new AutoGasLib.GTGasDataLimit();
			address = 0;

			// Only the first character of sepChar is used as the separator; an empty separator
			// falls back to tab.
			if (sepChar.Length == 0) sepChar = "\t";
			string[] array = csvline.Split(sepChar[0]);
			if (array.Length > 1) {
				idle = AutoGasLib.GTGasDataLimit.LoadFromCsv(array[0]);
				fastIdle = AutoGasLib.GTGasDataLimit.LoadFromCsv(array[1]);
			}
		}

		/// <summary>
		/// Clears both limit sets and then writes the built-in defaults; fast idle reuses the idle
		/// CO, HC, NOx, oil, ATQ and smoke limits and differs only in its RPM range and its lambda
		/// window.
		/// </summary>
		public void loadDefaults() {
			address = 0;
			isValid = true;
			Clear();

			idle.Co.MaxLimit = 0.15F;
			idle.Hc.MaxLimit = 200;
            idle.Nox.MaxLimit = 1000;
            idle.Oil.MinLimit = 60;
            idle.SmokeOpacity.MaxLimit = 41.58F;
			idle.ATQ.MaxLimit = 40;

			idle.Rpm.MaxLimit = 1500;
            idle.Rpm.MinLimit = 400;

			fastIdle.Co = idle.Co;
			fastIdle.Hc = idle.Hc;
            fastIdle.Nox = idle.Nox;
            fastIdle.Oil = idle.Oil;
			fastIdle.ATQ.MaxLimit = idle.ATQ.MaxLimit;

			fastIdle.Rpm.MaxLimit = 7000;
            fastIdle.Rpm.MinLimit = 2000;

            fastIdle.Lambda.MaxLimit = 1.05F;
            fastIdle.Lambda.MinLimit = 0.95F;
			fastIdle.SmokeOpacity.MaxLimit = idle.SmokeOpacity.MaxLimit;
		}
		public void Clear() {
			idle.Clear();
			fastIdle.Clear();
		}
		/// <summary>
		/// Oil and ATQ come from the idle limits alone; ToCsv and ToBytes write these idle values
		/// as the single oil and ATQ entries of a record.
		/// </summary>
		public AutoGasLib.GTLimit Oil {get{return idle.Oil;}}
		public AutoGasLib.GTLimit ATQ {get{return idle.ATQ;}}

		/// <summary>
		/// Newer text form: both limit sets encoded by GTGasDataLimit.SaveToCsv and joined by
		/// sepChar, which is the shape the string constructor reads back.
		/// </summary>
		public string ToCsvLine(string sepChar) {
			string line = idle.SaveToCsv() + sepChar + fastIdle.SaveToCsv();
			return line;
		}


		/// <summary>
		/// Legacy form: eleven columns in exactly the order the array constructor consumes them, so
		/// this output split on the same separator and passed with index 0 reloads the same values.
		/// </summary>
		public string ToCsv(string sepChar) {
			string line = idle.Co.MaxLimit.ToString()		+ sepChar +
				idle.Rpm.MinLimit.ToString()	+ sepChar +
				idle.Rpm.MaxLimit.ToString()	+ sepChar +

				fastIdle.Co.MaxLimit.ToString()	+ sepChar + 
				fastIdle.Hc.MaxLimit.ToString()	+ sepChar + 

				fastIdle.Lambda.MinLimit.ToString()	+ sepChar + 
				fastIdle.Lambda.MaxLimit.ToString()	+ sepChar + 
				fastIdle.Rpm.MinLimit.ToString()	+ sepChar + 
				fastIdle.Rpm.MaxLimit.ToString()	+ sepChar + 
				Oil.MinLimit.ToString()			+ sepChar +
				idle.ATQ.MaxLimit.ToString();
			return line;
		}
		/// <summary>
		/// Fixed 20-byte record: nine little-endian Int16 values, then two bytes. CO and lambda are
		/// scaled by 1000 and rounded, so a lambda limit of 1.03 is stored as 1030; scaled values must
		/// stay within -32768..32767, and oil and ATQ within 0..255.
		/// </summary>
		public byte[] ToBytes() {
            System.IO.MemoryStream ms = new System.IO.MemoryStream();

            System.IO.BinaryWriter bw = new System.IO.BinaryWriter(ms);

            bw.Write( (Int16)Math.Round(idle.Co.MaxLimit * 1000.0) );
			bw.Write( (Int16)idle.Rpm.MinLimit);
			bw.Write( (Int16)idle.Rpm.MaxLimit);

			bw.Write((Int16)Math.Round(fastIdle.Co.MaxLimit * 1000.0));
			bw.Write( (Int16)fastIdle.Hc.MaxLimit);
			bw.Write( (Int16)Math.Round(fastIdle.Lambda.MinLimit * 1000.0));
			bw.Write( (Int16)Math.Round(fastIdle.Lambda.MaxLimit * 1000.0));
			bw.Write( (Int16)fastIdle.Rpm.MinLimit);
			bw.Write( (Int16)fastIdle.Rpm.MaxLimit);

			bw.Write( (Byte)Oil.MinLimit);
			bw.Write( (Byte)idle.ATQ.MaxLimit);

            // GetBuffer returns the stream's whole internal array, which can be longer than the
            // data written, so only Position bytes (20 here) are copied out.
            byte[] buffer = new byte[ms.Position];
            Array.Copy( ms.GetBuffer(), buffer, buffer.Length);
            return buffer;
		}
	}




	/// <summary>
	/// Leaf of the tree: a named series with a type code and one TestCondition; the Title setter
	/// recomputes Key, so lookups compare simplified text.
	/// </summary>
	public class VehicleSeries {
		private string title;
		private string key;
		private int type;
		private TestCondition conditions;

		/// <summary>
		/// Byte offset of this series' 20-byte limit record in the binary file; CompileToBinary's
		/// first pass fills it in and its second pass writes it.
		/// </summary>
		public int address;

		/// <summary>
		/// Marks a series whose limits came from a line carrying the custom column; SaveToCsv
		/// writes it out as True or False.
		/// </summary>
		private bool custom;
		public VehicleSeries() {
			Title = "";
			type = 0;
			conditions = new TestCondition();
			address = 0;
		}
		/// <summary>
		/// The condition is kept by reference; findSeries passes null here only to obtain a Key.
		/// </summary>
		public VehicleSeries(string seriesName, int type, TestCondition condition) {
			Title = seriesName;
			this.type = type;
			conditions = condition;
			address = 0;
		}
		public bool Custom {
			get { return custom; }
			set { custom = value; }
		}
		public string Title {
			get {return title;}
			set {
				title = value;
				this.key = EmissionsDatabase.SimplifyText(title);
			}
		}
		public string Key { get { return key; } }
		public TestCondition Conditions { 
			get {return conditions;}
		}
		public int Type { get { return type; } }
	}

	/// <summary>
	/// Middle level: a titled list of series; address is the offset of this model's series table in
	/// the binary file, set by CompileToBinary.
	/// </summary>
	public class VehicleModel {
		private string title;
		private string key;
		public List<VehicleSeries> series;

		public int address;

		private bool custom;
		public VehicleModel() {
			Title = "";
			series = new List<VehicleSeries>();
			address = 0;
		}
		public VehicleModel(string title) {
			Title = title;
			series = new List<VehicleSeries>();
			address = 0;
		}
		public bool Custom {
			get { return custom; }
			set { custom = value; }
		}
		/// <summary>
		/// Builds a throwaway series only to put title through the same SimplifyText key, then
		/// returns the first series whose Key matches, so "café " finds a series titled "CAFE";
		/// returns null when nothing matches.
		/// </summary>
		public VehicleSeries findSeries(string title) {
			VehicleSeries matchValue = new VehicleSeries(title, 0, null);
			for (int i = 0; i < series.Count; i++) {
				if (series[i].Key == matchValue.Key) return series[i];
			}
			return null;
		}

		public string Title { get { return title; } set { title = value; key = EmissionsDatabase.SimplifyText(title); } }
		public string Key { get { return key; } }
	}

	/// <summary>
	/// Top level: a titled list of models; address is the offset of this make's model table in the
	/// binary file.
	/// </summary>
	public class VehicleMake {
		private string title;
		private string key;
		public List<VehicleModel> models;

		public int address;

		private bool custom;
		public VehicleMake() {
			Title = "";
			models = new List<VehicleModel>();
			address = 0;
		}
		public VehicleMake(string title) {
			Title = title;
			models = new List<VehicleModel>();
			address = 0;
		}
		public bool Custom {
			get { return custom; }
			set { custom = value; }
		}
		/// <summary>
		/// Uses the same key comparison as VehicleModel.findSeries; the first match in list order
		/// wins.
		/// </summary>
		public VehicleModel findModel(string model) {
			VehicleModel matchValue = new VehicleModel(model);
			for (int i = 0; i < models.Count; i++) {
				if (models[i].Key == matchValue.Key) return models[i];
			}
			return null;
		}

		public string Title { get { return title; } set { title = value; key = EmissionsDatabase.SimplifyText(title); } }
		public string Key { get { return key; } }
		/// <summary>
		/// Orders models by Key with ordinal character-code comparison, so the order does not
		/// depend on the current culture; series lists keep their order.
		/// </summary>
		public void Sort()
		{
			models.Sort((x, y) => string.Compare(x.Key, y.Key, StringComparison.Ordinal));
		}

	}



    /// <summary>
    /// Handles the creation, loading and saving of an emissions database.
    /// </summary>
	public class EmissionsDatabase {
		/// <summary>
		/// signature, version, the three counts and passcode make up the 13-byte binary header, in
		/// this order, at 2, 1, 2, 2, 2 and 4 bytes.
		/// </summary>
		public ushort signature;
		public byte version;
        /// <summary>
        /// The counters rise only in LoadFromCsv when it creates a node and fall in the Remove
        /// overloads, never below zero; Add leaves them unchanged.
        /// </summary>
        public ushort noOfMakes;
        public ushort noOfModels;
        public ushort noOfSeries;
		public uint passcode;
		public List<VehicleMake> makes;
		bool isRequireSave;
		/// <summary>
		/// Path of the last text file loaded in full, used by SaveToCsv() and so by Refresh; while
		/// it is empty, SaveToCsv() falls back to a default file name.
		/// </summary>
		private string csvFile;

        /// <summary>
        /// Constructor
        /// </summary>
		public EmissionsDatabase() {
			signature = 21625;
			version = 1;

			noOfMakes = 0;
			noOfModels = 0;
			noOfSeries = 0;
			passcode = 0;
			makes = new List<VehicleMake>();
			isRequireSave = false;

			csvFile = "";
		}

        /// <summary>
        /// Load a file (<see cref="LoadFromCsv(string,int)"/>)
        /// used to manage support from historic file types
        /// <param name="filePath">
        /// Source CSV
        /// </param>
        /// </summary>
        public bool Load(string filePath) {
			// Passes version 19, which LoadFromCsv stores into the version byte.
			return LoadFromCsv(filePath, 19);
		}
        /// <summary>
        /// Save this instance to file
        /// </summary>
        /// <param name="filePath">Target CSV, if null, use default.</param>
        public bool Save(string filePath) {
			if (filePath != null) return SaveToCsv(filePath);
			return SaveToCsv();
		}


        /// <summary>
        /// Convert non English string to English equivalent.
        /// </summary>
        public static string SimplifyText(string inputText)
        {
            if (inputText == null)
                return "";
			// Upper-casing first means only upper-case accented letters need mapping; each listed
			// letter becomes its plain form (Æ becomes two letters), and tabs and line breaks
			// become spaces so a simplified title cannot split a tab-separated line.
			inputText = inputText.ToUpper();

			inputText = inputText.Replace('Š', 'S');
			inputText = inputText.Replace('Ž', 'Z');
			inputText = inputText.Replace('À', 'A');
			inputText = inputText.Replace('Á', 'A');
			inputText = inputText.Replace('Â', 'A');
			inputText = inputText.Replace('Ã', 'A');
			inputText = inputText.Replace('Ä', 'A');
			inputText = inputText.Replace('Å', 'A');
			inputText = inputText.Replace("Æ", "AE");			
			inputText = inputText.Replace('Ç', 'C');
			inputText = inputText.Replace('È', 'E');
			inputText = inputText.Replace('É', 'E');
			inputText = inputText.Replace('Ë', 'E');
			inputText = inputText.Replace('Ê', 'E');
			inputText = inputText.Replace('Ì', 'I');
			inputText = inputText.Replace('Í', 'I');
			inputText = inputText.Replace('Î', 'I');
			inputText = inputText.Replace('Ï', 'I');
			inputText = inputText.Replace('Ð', 'D');
			inputText = inputText.Replace('Ñ', 'N');
			inputText = inputText.Replace('Ò', 'O');
			inputText = inputText.Replace('Ó', 'O');
			inputText = inputText.Replace('Ô', 'O');
			inputText = inputText.Replace('Õ', 'O');
			inputText = inputText.Replace('Ö', 'O');
			inputText = inputText.Replace('\t', ' ');
			inputText = inputText.Replace('\r', ' ');
			inputText = inputText.Replace('\n', ' ');
			inputText = inputText.Replace("  ", " ");
			return inputText.Trim();
		}
        /// <summary>
        /// True to require a re-save
        /// Use this to handle output file format changes, and be robust against things like updates.
        /// </summary>
        public bool RequireSave {
			get {return isRequireSave;}
			set {isRequireSave = value;}
		}

        /// <summary>
        /// Attempts to find a <see cref="VehicleMake"/> from the database that has the same
        /// Key as the provided make name (simplified)
        /// <see cref="SimplifyText(string))"/>
        /// </summary>
        /// <param name="make">A string that may represent the make name in the database</param>
        /// <returns>The matching <see cref="VehicleMake"/> if found, else null. </returns>
		public VehicleMake findMake(string make) {
            if (make == null)
                return null;
            VehicleMake matchValue;
            matchValue = new VehicleMake(make);
			for (int i = 0; i < makes.Count; i++) {
                // Matching uses the simplified key, so "café" and "CAFE" find the same make; the
                // lookup is a linear scan.
                if (makes[i].Key == matchValue.Key)
                    return makes[i];
            }
			return null;
		}

        /// <summary>
        /// Attempts to find a <see cref="VehicleModel"/> from the database that has the same
        /// Key as the provided make name (simplified)
        /// <see cref="SimplifyText(string))"/>
        /// </summary>
        /// <returns>The matching <see cref="VehicleModel"/> if found, else null. </returns>
		public VehicleModel findModel(VehicleMake make, string model) {
            if (model == null)
                return null;
            // make must be non-null; only a null model name is screened here.
            return make.findModel(model);
		}
        
        /// <summary>
        /// Attempts to find a <see cref="VehicleSeries"/> from the database that has the same
        /// Key as the provided make name (simplified)
        /// <see cref="SimplifyText(string))"/>
        /// </summary>
		public VehicleSeries findSeries(VehicleModel model, string series) {
            if (series == null)
                return null;
            // model must be non-null; only a null series name is screened here.
            return model.findSeries(series);
		}

        /// <summary>
        /// Walks make, model and series and creates only the levels that are missing, then returns
        /// the make. When the series already exists, type and condition are not applied to it.
        /// Unlike LoadFromCsv, names are stored as given rather than simplified, and neither the
        /// counters nor RequireSave change.
        /// </summary>
        public VehicleMake Add(string make, string model, string series, int type, TestCondition condition)
        {
            VehicleMake vMake;
            VehicleModel vModel;
            VehicleSeries vSeries;

            vMake = findMake(make);
            if (vMake == null)
            {
                vSeries = new VehicleSeries(series, type, condition);
                vModel = new VehicleModel(model);
                vMake = new VehicleMake(make);

                vModel.series.Add(vSeries);
                vMake.models.Add(vModel);
                makes.Add(vMake);
            }
            else
            {
                vModel = vMake.findModel(model);
                if (vModel == null)
                {
                    vSeries = new VehicleSeries(series, type, condition);
                    vModel = new VehicleModel(model);

                    vModel.series.Add(vSeries);
                    vMake.models.Add(vModel);
                }
                else
                {
                    vSeries = vModel.findSeries(series);
                    if (vSeries == null)
                    {
                        vModel.series.Add(new VehicleSeries(series, type, condition));
                    }
                }
            }
            return vMake;
        }

        //04 MAR 13 Version 1.1.3
        public bool Remove(VehicleMake make)
        {
			if (make == null) return false;
			// Children are removed back to front so that each removal does not shift the entries
			// still to be visited; each child removal also decrements its own counter.
			for (int i = make.models.Count - 1; i >= 0; i--) {
				Remove(make, make.models[i]);
			}
			makes.Remove(make);
			// Counters stop at zero, so removing nodes created by Add, which never counted them,
			// cannot wrap the unsigned value.
			if (noOfMakes > 0) noOfMakes--;
			isRequireSave = true;
			return true;
		}

        //04 MAR 13 Version 1.1.3
		public bool Remove(VehicleMake make, VehicleModel model) {
			if (make == null || model == null) return false;
			for (int i = model.series.Count - 1; i >= 0; i--) {
				Remove( model, model.series[i]);
			}
			make.models.Remove(model);
			if (noOfModels > 0) noOfModels--;
			isRequireSave = true;
			return true;
		}

        //04 MAR 13 Version 1.1.3
		public bool Remove(VehicleModel model, VehicleSeries series) {
			if (model == null || series == null) return false;
			model.series.Remove(series);
			if (noOfSeries > 0) noOfSeries--;
			isRequireSave = true;
			return true;
		}

        //04 MAR 13 Version 1.1.3
		public void Refresh() {
			// Writes only when an edit has set the flag, and writes to the file that SaveToCsv()
			// resolves.
			if (isRequireSave) SaveToCsv();
		}
        /// <summary>
        /// Save this instance to the predefined CSV target.
        /// Typically named "EmissionDb.dat"
        /// -- Though this file is currently not encrypted.
        /// </summary>
		public bool SaveToCsv() {
			if (csvFile == null || csvFile.Length == 0) csvFile = "EmissionDb.dat";
			return SaveToCsv(csvFile);
		}
        /// <summary>
        /// Save this instance to the provided CSV target.
        /// </summary>
		public bool SaveToCsv( string targetFile) {
			StreamWriter dbFile;
			string tempStr;
			try {
				// Code page 1252 is also used by CorrectCsv, LoadFromCsv, Test and
				// CompileToBinary, so accented titles keep the same bytes; a file that cannot be
				// opened returns false, while errors during writing propagate.
				dbFile = new StreamWriter(targetFile, false, Encoding.GetEncoding(1252));
			}catch{
				return false;
			}

			// The first line is a header; LoadFromCsv and CorrectCsv skip it without checking its
			// text.
			tempStr = "Emission Database v1";
			dbFile.WriteLine(tempStr);

			for (int i = 0; i < makes.Count; i++) {
				VehicleMake make = makes[i];
				for (int j = 0; j < make.models.Count; j++) {
					VehicleModel model = make.models[j];
					for (int k = 0; k < model.series.Count; k++) {
						VehicleSeries series = model.series[k];
						// Each series becomes seven tab fields: type, make, model, series, custom
						// flag, then idle and fast-idle limits; the bool prints as True or False,
						// which Convert.ToBoolean reads back in LoadFromCsv.
						tempStr = series.Type + "\t" + make.Title + "\t" + model.Title + "\t" + series.Title + "\t" + series.Custom + "\t" + 
							series.Conditions.ToCsvLine("\t");
						dbFile.WriteLine(tempStr);
					}
				}
			}
			dbFile.Close();
			return true;
		}
        /// <summary>
        /// Checks whether the provided CSV has a tab format error.
        /// </summary>
		public bool CorrectCsv( string sourceTextFile) {

            string line;
			string[] lineArray, nextLineArray;

          
          
            if (!File.Exists(sourceTextFile))
            {
                return false;
            }

			//  Below:  Open file and determine whether it has a tab format error.

            StreamReader dbFile;
			try {
				dbFile = new StreamReader(sourceTextFile, Encoding.GetEncoding(1252));
			}catch{
				return false;
			}

			// Only the first data line is inspected: the result is true when the text before its
			// first ';' splits into five or more tab fields, or when the whole line splits into
			// fewer fields than that leading part. A missing, unopenable or header-only file gives
			// false.
			if (!dbFile.EndOfStream) {
				line = dbFile.ReadLine();	//first line
				if (!dbFile.EndOfStream) {
					line = dbFile.ReadLine();	//second line is the first database entry
					lineArray = line.Split('\t');	//Expand the second line
					// Everything after the first ';' is dropped before splitting, which gives the
					// field count of the leading part of the line.
					nextLineArray = line.Split(';')[0].Split('\t');  //What it should be.

					if (lineArray.Length < nextLineArray.Length || nextLineArray.Length >= 5) {
						dbFile.Close();
						return true;
					}
				}
			}
			dbFile.Close();
			return false;


		}

        /// <summary>
        /// Load an emissions database from a source CSV
        /// <param name="sourceTextFile">The CSV to Load</param>
        /// </summary>
		public bool LoadFromCsv( string sourceTextFile, int version) {
			// A missing file returns false with the current tree untouched; past this check
			// version is overwritten and makes is replaced, so a file that cannot be opened leaves
			// an empty tree.
			if (!File.Exists(sourceTextFile)) {
				return false;
			}

		 
			//Below:  Now create the database.

			this.version = (byte)version;
			makes = new List<VehicleMake>();

			StreamReader dbFile;
			try {
				dbFile = new StreamReader(sourceTextFile, Encoding.GetEncoding(1252));
			}catch{
				return false;
			}

			int lineCnt = 0;
			string line;
            string[] lineArray, conditionArray;
			while (!dbFile.EndOfStream) {
				line = dbFile.ReadLine();
				// The first line read is the header and is skipped; every later line describes one
				// series.
				if (lineCnt > 0) {
					string str2;
                    string seriesName;
					string modelStr, modelName;
					string makeStr, makeName;
					Boolean custom = false;

					TestCondition condToAdd = null;
					lineArray = line.Split('\t');
					conditionArray = line.Split(';')[0].Split('\t');

					//  Custom identifies it as changed by user.
					if (conditionArray.Length == 6) {
						custom = Convert.ToBoolean(conditionArray[4]);	// Check file, but get rid of the stray Custom code.
						for (int recPtr = 4; recPtr < lineArray.Length-1; recPtr++) lineArray[recPtr] = lineArray[recPtr+1];
						Array.Resize(ref lineArray, lineArray.Length - 1);
					} else {
						custom = false;
					}
					// Lines with fewer than four fields are ignored. Field 0 is the type and
					// fields 1 to 3 are make, model and series; all three names are simplified
					// before lookup and stored in that simplified form.
					if (lineArray.Length >= 4) {
						str2 = lineArray[0];

						makeStr = lineArray[1];
						makeName = SimplifyText(makeStr);

						modelStr = lineArray[2];
						modelName = SimplifyText(modelStr);

						seriesName = SimplifyText(lineArray[3]);

						// After the custom column is removed, six fields means the two-blob form
						// from ToCsvLine and fourteen or more means the legacy numeric columns;
						// any other count gives no condition, and the line adds nothing.
						if (lineArray.Length == 6) {
							condToAdd = new TestCondition(lineArray[4] + "\t" + lineArray[5],"\t");
						} else if (lineArray.Length >= 14) {
							float idleCo;
							try {
								// An unparsable idle CO counts as zero, and a zero idle CO skips
								// the whole line.
								idleCo = Convert.ToSingle(lineArray[4].Trim());
							} catch {
								idleCo = 0;
							}
							if (idleCo == 0) continue;	//  Skip all 0 condition records.  Found in BMW file.
							condToAdd = new TestCondition(lineArray, 4);
						}
						if (condToAdd != null) {
							VehicleMake vMake;
							VehicleModel vModel;
							VehicleSeries vSeries;

							// Each level is reused when its key already exists, so a make or model
							// spread over many lines collects all its children; counters rise only
							// when a node is created.
							vMake = findMake(makeName);
							if (vMake == null) {
								vMake = new VehicleMake(makeName);
								makes.Add(vMake);
								this.noOfMakes++;
							}
							vModel = findModel(vMake, modelName);
							if (vModel == null) {
								vModel = new VehicleModel(modelName);
								vMake.models.Add(vModel);
								this.noOfModels++;
							}
							vSeries = findSeries(vModel, seriesName);
							// A series already present keeps its first type and condition, and a
							// repeated line only changes Custom. Example: two lines for the same
							// series with custom False and then True leave the first limits in
							// place and Custom true.
							if (vSeries == null) {
								int type = 0;
								try {
									type = Convert.ToInt32(str2);
								} catch {
								}
								vModel.series.Add(new VehicleSeries(seriesName, type, condToAdd));
								this.noOfSeries++;
							}
							findSeries(vModel, seriesName).Custom = custom;

						}
					}
				}
				lineCnt++;
			}
			dbFile.Close();
			// Recorded only after a full read, so SaveToCsv() and Refresh write back to this file.
			csvFile = sourceTextFile;
			return true;
		}

		//06 MAR 2013
		public static bool Test(string binaryDb, string make, string model) {

			// Walks the binary layout that CompileToBinary writes. It reads the 13-byte header,
			// scans the make table for a title equal to make (case-sensitive, as stored), and
			// jumps to that make's model table. There it takes the first model whose title starts
			// with model, ignoring case, then jumps to that model's series table and reads its
			// entries.
			bool returnValue = false;
			if (!File.Exists(binaryDb)) {
				return false;
			}

			FileStream dbFile = new FileStream(binaryDb, FileMode.Open, FileAccess.Read, FileShare.Read);
			BinaryReader br = new BinaryReader(dbFile);
			EmissionsDatabase edb = new EmissionsDatabase();
			br.BaseStream.Position = 0;
			edb.signature = br.ReadUInt16();	//offset 0x00
			edb.version = br.ReadByte();		//offset 0x02
			edb.noOfMakes = br.ReadUInt16();	//offset 0x03			
			edb.noOfModels = br.ReadUInt16();	//offset 0x05			
			edb.noOfSeries = br.ReadUInt16();	//offset 0x07			
			edb.passcode = br.ReadUInt32();		//offset 0x09

			// Each table is a count byte followed by entries, each a length byte, that many
			// code-page-1252 bytes and a 4-byte little-endian offset; a failed match closes the
			// file and returns false.
			int numOfMakes = br.ReadByte();
			int makeLen;
			byte[] makeBytes;
			int makeAddress;
			int modelAddress = -1;
			for (int i = 0; i < numOfMakes; i++) {
				makeLen = br.ReadByte();
				makeBytes = br.ReadBytes(makeLen);
				makeAddress = (int)br.ReadUInt32();
				if (Encoding.GetEncoding(1252).GetString(makeBytes) == make) {
					modelAddress = makeAddress;
					break;
				}
			}
			if (modelAddress < 0) {
				br.Close();
				dbFile.Close();
				return false;
			}
			int seriesAddress = -1;
			br.BaseStream.Position = modelAddress;
			numOfMakes = br.ReadByte();
			for (int i = 0; i < numOfMakes; i++) {
				makeLen = br.ReadByte();
				makeBytes = br.ReadBytes(makeLen);
				makeAddress = (int)br.ReadUInt32();
				// IndexOf(...) == 0 is a prefix test, so model "ab" matches a stored "ABC DEF" if
				// that title comes before any exact title.
				if (Encoding.GetEncoding(1252).GetString(makeBytes).ToUpper().IndexOf( model.ToUpper()) == 0) {
					seriesAddress = makeAddress;
					break;
				}
			}
			if (seriesAddress < 0) {
				br.Close();
				dbFile.Close();
				return false;
			}

			br.BaseStream.Position = seriesAddress;
			numOfMakes = br.ReadByte();
			for (int i = 0; i < numOfMakes; i++) {
				makeLen = br.ReadByte();
				makeBytes = br.ReadBytes(makeLen);
				makeAddress = (int)br.ReadUInt32();
			}
			br.Close();
			dbFile.Close();
			return returnValue;
		}
        /// <summary>
        /// Converts a provided source text (CSV) file to a binary (DB)
        /// </summary>
		public static bool CompileToBinary( string destDbFile, string sourceTextFile, UInt32 passcode) {

			if (!File.Exists(sourceTextFile)) {
				return false;
			}

			BinaryWriter dbFile;
            FileStream dbFileFs;

			// The source is loaded into a fresh instance with version 19, so the header counts and
			// the titles, already simplified, come from that load.
			EmissionsDatabase edb = new EmissionsDatabase();
			edb.LoadFromCsv( sourceTextFile, 19);

			// Any existing output is deleted so that the CreateNew open below can succeed; a file
			// that cannot be deleted returns false.
			if (File.Exists(destDbFile)) {		//  At first GetInstance, this will be new.  So, no delete.
				try {
					File.Delete(destDbFile);
				}catch{
					return false;
				}
			}
            dbFileFs = new FileStream(destDbFile, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.None);
            dbFile = new BinaryWriter(dbFileFs);


            int numRequired = 0;    //  Used along with "while" below as a way to create addresses in the correct position.
                                    //  See Note below about addresses.
            edb.passcode = passcode;
            // The two passes write identical byte lengths. In the first, every address is still
            // zero and each table records where it really starts; the second rewrites from offset
            // 0 with those recorded offsets filled in, so every pointer lands on its table.
            while (true)
            {
                dbFile.BaseStream.Position = 0;
                dbFile.Write(edb.signature);			//offset 0x00
                dbFile.Write(edb.version);				//offset 0x02
                dbFile.Write(edb.noOfMakes);				//offset 0x03
                dbFile.Write(edb.noOfModels);				//offset 0x05
                dbFile.Write(edb.noOfSeries);				//offset 0x07
                dbFile.Write(edb.passcode);				//offset 0x09
                // Entry counts and title lengths are single bytes, so each table's entry count and
                // each title's encoded length must stay within 255.
                dbFile.Write((byte)edb.makes.Count);	//offset 0x0D
                for (int i = 0; i < edb.makes.Count; i++)
                {
                    byte[] str;
                    str = Encoding.GetEncoding(1252).GetBytes(edb.makes[i].Title);
                    dbFile.Write((byte)str.Length);
                    dbFile.Write(str, 0, str.Length);
                    // Example: with one make titled "ABC", its entry is 1 length byte, 3 title
                    // bytes and a 4-byte offset, 8 bytes from 0x0E, so its model table begins at
                    // 0x16.
                    dbFile.Write((uint)edb.makes[i].address);
                }

                // Note:  need to create the address by adding a place for it without writing one.
                //  Then fill-in later once you find it.
                for (int i = 0; i < edb.makes.Count; i++)
                {
                    VehicleMake make = edb.makes[i];
                    // Model tables follow the make table in make order, and each starts with its
                    // model count.
                    make.address = (int)dbFile.BaseStream.Position;
                    dbFile.Write((byte)make.models.Count);
                    for (int j = 0; j < make.models.Count; j++)
                    {
                        byte[] str;
                        VehicleModel model = make.models[j];
                        str = Encoding.GetEncoding(1252).GetBytes(model.Title);
                        dbFile.Write((byte)str.Length);
                        dbFile.Write(str, 0, str.Length);
                        dbFile.Write((uint)model.address);
                    }
                }

                for (int i = 0; i < edb.makes.Count; i++)
                {
                    VehicleMake make = edb.makes[i];
                    for (int j = 0; j < make.models.Count; j++)
                    {
                        VehicleModel model = make.models[j];
                        // Series tables follow all model tables, in make-then-model order.
                        model.address = (int)dbFile.BaseStream.Position;
                        dbFile.Write((byte)model.series.Count);
                        for (int k = 0; k < model.series.Count; k++)
                        {
                            byte[] str;
                            VehicleSeries series = model.series[k];
                            str = Encoding.GetEncoding(1252).GetBytes(series.Title);
                            dbFile.Write((byte)str.Length);
                            dbFile.Write(str, 0, str.Length);
                            dbFile.Write((uint)series.address);
                        }
                    }
                }

                for (int i = 0; i < edb.makes.Count; i++)
                {
                    VehicleMake make = edb.makes[i];
                    for (int j = 0; j < make.models.Count; j++)
                    {
                        VehicleModel model = make.models[j];
                        for (int k = 0; k < model.series.Count; k++)
                        {
                            byte[] str;
                            VehicleSeries series = model.series[k];
                            // Condition records come last, 20 bytes each from
                            // TestCondition.ToBytes, in the same nested order.
                            series.address = (int)dbFile.BaseStream.Position;
                            str = series.Conditions.ToBytes();
                            dbFile.Write(str, 0, str.Length);
                        }
                    }
                }
                // numRequired is 0 after the first pass, so the loop runs again; after the second
                // pass it is 1 and the loop ends.
                if (numRequired++ > 0)  break;
            }

            dbFile.Close();
            dbFileFs.Close();
            return true;
        }

        /// <summary>
        /// Accepts a TreeView and returns a tree view populated with the database information.
        /// </summary>
        /// <param name="tv">The TreeViewe to populate</param>
		public void SortAphabetical() {
			// Orders makes, and through VehicleMake.Sort each make's models, by Key with ordinal
			// comparison; series keep their order.
			makes.Sort((x, y) => string.Compare(x.Key, y.Key, StringComparison.Ordinal));
			foreach (VehicleMake make in makes) make.Sort();
		}

		/// <summary>
		/// Rebuilds tv from scratch with one node per make, model and series in list order, using
		/// image index 0, 1 and 2 for the three levels; it returns the same TreeView, or null when
		/// tv is null.
		/// </summary>
		public TreeView PopulateTreeView(TreeView tv) {
			if (tv == null)
				return null;

			tv.Nodes.Clear();

			for (int i = 0; i < makes.Count; i++) {
				TreeNode mn = new TreeNode();
				VehicleMake make = makes[i];

				mn.Text = make.Title;
				mn.ImageIndex = 0;
				mn.SelectedImageIndex = 0;

				for (int j = 0; j < make.models.Count; j++) {
					TreeNode pmn = new TreeNode();
					VehicleModel model = make.models[j];

					pmn.Text = model.Title;
					pmn.ImageIndex = 1;
					pmn.SelectedImageIndex = 1;
					for (int k = 0; k < model.series.Count; k++) {
						TreeNode series = new TreeNode();
						series.Text = model.series[k].Title;
						series.ImageIndex = 2;
						series.SelectedImageIndex = 2;
						pmn.Nodes.Add(series);
					}
					mn.Nodes.Add(pmn);
				}
				tv.Nodes.Add(mn);
			}
			return tv;

		}



	}
}
