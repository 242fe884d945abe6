using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;

namespace MyFITS
{
    /// <summary>
    /// The primary header of a FITS file: 80-character cards in 2880-byte blocks, ending with END.
    /// Cards keep their order; HISTORY, COMMENT and blank keys are commentary cards without "= ".
    /// </summary>
    public class FITSHeader
    {
        private class Card
        {
            public string Key, Value, Comment;
            public bool Quoted;
        }

        private readonly List<Card> cards = new List<Card>();

        internal FITSHeader() { }

        /// <summary>Reads only the header of the file.</summary>
        public FITSHeader(string file)
        {
            using (FileStream stream = File.OpenRead(file))
                Read(stream);
        }

        internal static bool IsCommentary(string key)
        {
            return key == "HISTORY" || key == "COMMENT" || key == "";
        }

        /// <summary>Reads cards block by block up to END; the stream is left at the start of the data.</summary>
        internal void Read(Stream stream)
        {
            byte[] block = new byte[2880];
            while (true)
            {
                if (stream.Read(block, 0, 2880) != 2880) throw new InvalidDataException("Not a FITS file: no END card.");
                string text = Encoding.ASCII.GetString(block);
                for (int c = 0; c < 36; c++)
                {
                    string card = text.Substring(c * 80, 80);
                    string key = card.Substring(0, 8).Trim();
                    if (cards.Count == 0 && key != "SIMPLE") throw new InvalidDataException("Not a FITS file: no SIMPLE card.");
                    if (key == "END") return;
                    cards.Add(ParseCard(key, card));
                }
            }
        }

        private static Card ParseCard(string key, string card)
        {
            if (IsCommentary(key) || card.Substring(8, 2) != "= ")
                return new Card { Key = key, Value = card.Substring(8).TrimEnd(), Comment = "" };
            string field = card.Substring(10);
            Card result = new Card { Key = key, Comment = "" };
            int slash;
            if (field.TrimStart().StartsWith("'"))
            {
                int start = field.IndexOf('\'') + 1, end = start;
                StringBuilder value = new StringBuilder();
                while (end < field.Length)
                {
                    if (field[end] == '\'')
                    {
                        if (end + 1 < field.Length && field[end + 1] == '\'') { value.Append('\''); end += 2; continue; }
                        break;
                    }
                    value.Append(field[end++]);
                }
                result.Value = value.ToString().TrimEnd();
                result.Quoted = true;
                slash = field.IndexOf('/', Math.Min(end, field.Length));
            }
            else
            {
                slash = field.IndexOf('/');
                result.Value = (slash < 0 ? field : field.Substring(0, slash)).Trim();
            }
            if (slash >= 0) result.Comment = field.Substring(slash + 1).Trim();
            return result;
        }

        /// <summary>The keys of the value cards, in order.</summary>
        internal IEnumerable<string> Keys => cards.Where(c => !IsCommentary(c.Key)).Select(c => c.Key);

        /// <summary>The value of the first card with this key, without quotes; "" when there is none.</summary>
        public string GetKeyValue(string key)
        {
            Card card = cards.Find(c => c.Key == key.Trim().ToUpperInvariant());
            return card == null ? "" : card.Value;
        }

        /// <summary>Changes the value of the key, or adds the card (at index, or at the end) when it is absent.</summary>
        public void SetKey(string key, string value, bool addIfNotFound = true, int index = -1)
        {
            Card card = cards.Find(c => c.Key == key.Trim().ToUpperInvariant());
            if (card == null)
            {
                if (addIfNotFound) AddKey(key, value, "", index);
                return;
            }
            card.Value = value;
            card.Quoted = !IsBare(value);
        }

        /// <summary>Adds a card at index, or at the end when index is -1.</summary>
        public void AddKey(string key, string value, string comment, int index = -1)
        {
            key = key.Trim().ToUpperInvariant();
            Card card = new Card { Key = key, Value = value ?? "", Comment = comment ?? "", Quoted = !IsBare(value) };
            if (IsCommentary(key))
            {
                card.Value = (card.Value.Trim() + " " + card.Comment.Trim()).Trim();
                card.Comment = "";
            }
            if (index < 0 || index > cards.Count) cards.Add(card);
            else cards.Insert(index, card);
        }

        private static bool IsBare(string value)
        {
            value = (value ?? "").Trim();
            return value == "T" || value == "F" || double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out _);
        }

        /// <summary>The header as 2880-byte blocks, with END.</summary>
        internal byte[] ToBytes()
        {
            StringBuilder text = new StringBuilder();
            foreach (Card card in cards)
            {
                string line;
                if (IsCommentary(card.Key))
                    line = card.Key.PadRight(8) + card.Value;
                else
                {
                    string value = card.Quoted ? ("'" + card.Value.Replace("'", "''").PadRight(8) + "'").PadRight(20) : card.Value.Trim().PadLeft(20);
                    line = card.Key.PadRight(8) + "= " + value + (card.Comment == "" ? "" : " / " + card.Comment);
                }
                text.Append(line.Length > 80 ? line.Substring(0, 80) : line.PadRight(80));
            }
            text.Append("END".PadRight(80));
            while (text.Length % 2880 != 0) text.Append(' ');
            return Encoding.ASCII.GetBytes(text.ToString());
        }
    }
}
