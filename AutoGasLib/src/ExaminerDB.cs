/*
 * Keeps Examiner records in a list and stores them in one binary file: a UInt32 signature, an
 * Int32 version, then one Examiner record after another until end of file. Add, RemoveAt and Edit
 * each mark the list for saving and call Refresh, which saves at once to the path last given to
 * Save or Load. That path has to be set first for edits to reach a file; with the initial empty
 * path, opening the file fails and Save returns false.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace AutoGasLib
{
    public class ExaminerDb
    {
        /// <summary>
        /// Also handed out by Items; changes made through that list are written only when an
        /// editing method or Save next runs.
        /// </summary>
        private List<Examiner> items;

        private const uint FILE_SIGNATURE = 0x00053663;
        private const int FILE_VERSION = 1;

        private string dbFile;
        /// <summary>
        /// Set by each edit and cleared by Refresh just before it saves.
        /// </summary>
        private bool isRequiredSave;

        public ExaminerDb()
        {
            this.items = new List<Examiner>();
            dbFile = "";
        }

        public int Count
        {
            get
            {
                return items.Count;
            }
        }

        public Examiner Add(Examiner item)
        {
            if (item != null)
            {
                this.items.Add(item);
                this.isRequiredSave = true;
                this.Refresh();
            }
            return item;
        }

        public void RemoveAt(int index)
        {
            // Indexes at or past Count are ignored without saving.
            if (index < items.Count)
            {
                items.RemoveAt(index);
                this.isRequiredSave = true;
                this.Refresh();
            }
        }

        public void Edit(int index, Examiner value)
        {
            // No bounds check here; an out-of-range index throws from the list before anything is
            // marked for saving.
            this.items[index] = value;
            this.isRequiredSave = true;
            this.Refresh();
        }

        public void Refresh()
        {
            if (this.isRequiredSave)
            {
                this.isRequiredSave = false;
                Save();
            }
        }

        public List<Examiner> Items
        {
            get
            {
                return this.items;
            }
        }

        public bool Save()
        {
            return this.Save(dbFile);
        }

        /// <summary>
        /// Remembers the path for later saves. Any existing file is deleted first because
        /// FileMode.OpenOrCreate does not truncate, so a shorter list would otherwise leave old
        /// bytes at the end. Returns false only when the file cannot be opened.
        /// </summary>
        public bool Save(string dbFile)
        {
            this.dbFile = dbFile;
            if (System.IO.File.Exists(dbFile))
            {
                try
                {
                    System.IO.File.Delete(dbFile);
                }
                catch
                {
                }
            }

            FileStream file;
            try
            {
                file = new FileStream(dbFile, System.IO.FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite);
            }
            catch
            {
                return false;
            }
            BinaryWriter writer = new BinaryWriter(file);

            file.Position = 0;
            uint sign;
            int ver;

            sign = ExaminerDb.FILE_SIGNATURE;
            ver = ExaminerDb.FILE_VERSION;

            writer.Write(sign);
            writer.Write(ver);

            for (int i = 0; i < this.items.Count; i++)
            {
                this.items[i].Write(writer);
            }

            file.Close();

            return true;
        }

        /// <summary>
        /// Records the path even when loading fails, and appends records to the current list
        /// without clearing it. A missing, unopenable or wrongly signed file returns false; a file
        /// shorter than 8 bytes returns true with nothing added. The version is read but not
        /// compared.
        /// </summary>
        public bool Load(string dbFile)
        {
            this.dbFile = dbFile;

            if (!File.Exists(dbFile))
            {
                return false;
            }

            FileStream file;
            try
            {
                file = new FileStream(dbFile, System.IO.FileMode.Open, FileAccess.Read, FileShare.Read);
            }
            catch
            {
                return false;
            }
            BinaryReader reader = new BinaryReader(file);

            file.Position = 0;
            if (file.Length >= 8)
            {
                uint sign;
                int ver;

                sign = reader.ReadUInt32();
                ver = reader.ReadInt32();

                if (sign == ExaminerDb.FILE_SIGNATURE)
                {
                    Examiner examiner;
                    while (reader.BaseStream.Position < reader.BaseStream.Length)
                    {
                        examiner = Examiner.Read(reader);
                        // A null result is skipped; Read has already consumed what it read, so a
                        // record with a wrong tag moves the scan on by four bytes.
                        if (examiner != null)
                        {
                            items.Add(examiner);
                        }
                    }
                }
                else
                {
                    file.Close();
                    return false;
                }
            }

            file.Close();

            return true;
        }

    }
}
