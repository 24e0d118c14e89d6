/*
 * Extracts tag fields from a file path by turning a placeholder pattern such as "%A - %T" into a
 * right-to-left regex with named groups, and can also guess such a pattern from the path itself.
 * The constructor stores the path and pattern, enables both clean-up options and parses at once.
 * Changing Pattern, Capitalize or FixWhitespaces takes effect only when ParseFilename is called
 * again. GuessPattern splits the path into tokens and scores each one for artist, album, title and
 * track, using tag values and simple heuristics. It assigns a winner to each field and writes the
 * resulting placeholder pattern into the shared pattern field.
 */
using System;
using System.Collections;
using System.Text;
using System.Text.RegularExpressions;

namespace ID3Sync.IO {
    /// <summary>
    /// Provides methods to parse a filename and return the <see cref="Artist"/>, 
    /// <see cref="Album"/>, <see cref="Genre"/>, <see cref="Year"/>, <see cref="Comment"/>, 
    /// <see cref="Track"/> and <see cref="Title"/> components depending on the given pattern.
    /// </summary>
    /// <remarks>
    /// The filename given to <see cref="ParseFilename"/> must end with an extension (e.g. ".mp3"). 
    /// </remarks>
    public class FilenameParser {
        #region Pattern-Parsing Declarations
        /// <summary>
        /// Fields a token can be scored for; None means the token has no positive score left.
        /// </summary>
        private enum Field {
            Artist,
            Album,
            Title,
            Track,
            None
        }

        /// <summary>
        /// One segment of the path, with a running score per Field kept in a Hashtable.
        /// </summary>
        private class Token {
            private string token;
            private Hashtable fields;

            public Token(string token) {
                this.token = token;
                this.fields = new Hashtable();
            }

            public string Value {
                get { return token; }
            }


            /// <summary>
            /// Scores add up across calls, so one token gathers points for the same field from
            /// several tags and heuristics.
            /// </summary>
            public void AddField(Field f, double p) {
                if (fields.ContainsKey(f)) {
                    double d = (double) fields[f];
                    fields[f] = d+p;
                } else fields.Add(f, p);
            }

            public double GetField(Field f) {
                if (fields.ContainsKey(f)) return (double)fields[f];
                else return 0;
            }

            public void RemoveField(Field f) {
                if (fields.ContainsKey(f)) fields.Remove(f);
            }

            /// <summary>
            /// Returns the field with the highest score strictly above zero. On a tie it keeps the
            /// field that Hashtable enumeration reaches first, and a token with no scores yields
            /// None.
            /// </summary>
            public Field GetWinner() {
                double winner = 0;
                double tmp;
                Field winnerField = Field.None;
                foreach (Field f in fields.Keys) {
                    tmp = (double)fields[f];
                    if (tmp > winner) {
                        winnerField = f;
                        winner = tmp;
                    }
                }
                
                return winnerField;
            }
        }
        #endregion

        #region Private Variables
        private string pattern;
        private string filename;

        private string title;
        private string artist;
        private string album;
        private string year;
        private string comment;
        private string track;
        private string genre;

        private bool capitalize;
        private bool fixWhitespaces;
        #endregion



        public FilenameParser(string filename, string pattern) {
            this.filename = filename;
            this.pattern = pattern;
            this.capitalize = true;
            this.fixWhitespaces = true;

            ParseFilename();
        }


        #region Static Parsing Helper Methods
        /// <summary>
        /// Uppercases the first letter or digit of the matched word and lowercases every uppercase
        /// letter after it, keeping any leading punctuation. For example, "(hELLO" becomes "(Hello"
        /// and "AC/DC" becomes "Ac/dc".
        /// </summary>
        public static string CapText(System.Text.RegularExpressions.Match m) {
            StringBuilder word = new StringBuilder(m.ToString());
            int c = 0;
            // find first char of actual word
            for (;c<word.Length; c++) {
                if (Char.IsLetterOrDigit(word[c])) {
                    if (Char.IsLower(word[c])) {
                        word[c] = Char.ToUpper(word[c]);
                    }                        
                    break;
                }
            }

            for (int i=c+1; i<word.Length; i++) {
                if (Char.IsUpper(word[i])) word[i] = Char.ToLower(word[i]);
            }

            return word.ToString();    
        }

        /// <summary>
        /// The match is "%" plus a lowercase letter, so index 1 is that letter; uppercasing it lets
        /// "%a" work like "%A".
        /// </summary>
        private static string CapPlaceholder(System.Text.RegularExpressions.Match m) {
            return "%"+Char.ToUpper(m.ToString()[1]);         
        }
        
        private static string EscapeRegex(string text) {
            // Backslashes are doubled first, so the backslashes added for later characters are not
            // doubled again. "%" and letters are left alone, so the placeholders survive escaping.
            string clean = text.Replace(@"\", @"\\");
            clean = clean.Replace("[", @"\[");
            clean = clean.Replace("]", @"\]");
            clean = clean.Replace("(", @"\(");
            clean = clean.Replace(")", @"\)");
            clean = clean.Replace(".", @"\.");
            clean = clean.Replace("+", @"\+");
            clean = clean.Replace("$", @"\$");
            clean = clean.Replace("^", @"\^");
            clean = clean.Replace("{", @"\{");
            clean = clean.Replace("}", @"\}");
            return clean;
        }

        private static void TokenCompare(Token token, string text, Field field) {
            // Compares case-insensitively after trimming both sides; each match adds 0.5 to the
            // field.
            if (String.Compare(token.Value.Trim(), text.Trim(), true) == 0)
                token.AddField(field, 0.5);
        }
        #endregion

        #region Parsing
        /// <summary>
        /// Analyzes a filename and tries to calculate a pattern which would best fit the filename.
        /// </summary>
        /// <remarks>
        /// If <c>tag1</c> and <c>tag2</c> are specified, their values are used for the calculation.
        /// The calculated pattern is applied to <see cref="Pattern"/>.
        /// </remarks>
        public void GuessPattern(IMetaParser tag1, IMetaParser tag2) {
            // Works on a copy of the stored path. Underscores become blanks, and everything from
            // the last dot on is cut off, so a path without a dot makes Substring throw.
            string pattern = filename.Replace("_", " ");
            pattern = pattern.Substring(0, pattern.LastIndexOf('.'));
            
            // Folders and dash-separated parts become tokens. The blanks around each part stay in
            // the token and are trimmed only when comparing.
            string[] tokens = pattern.Split(new char[] {'-', '\\'});
            ArrayList toks = new ArrayList();
            Token winnerArtist = null, winnerAlbum=null, winnerTitle=null, winnerTrack=null;

            foreach (string s in tokens) toks.Add(new Token(s));

            foreach (Token t in toks) {
                if (tag1 != null) {
                    TokenCompare(t, tag1.Artist, Field.Artist);
                    TokenCompare(t, tag1.Album, Field.Album);
                    TokenCompare(t, tag1.Title, Field.Title);
                }

                if (tag2 != null) {
                    TokenCompare(t, tag2.Artist, Field.Artist);
                    TokenCompare(t, tag2.Album, Field.Album);
                    TokenCompare(t, tag2.Title, Field.Title);
                }

                try {
                    // Numbers 1 to 24 score 0.8 for track and 25 to 99 score 0.4, so "07" gets 0.8
                    // and "1999" gets nothing. Non-numeric tokens throw FormatException, which is
                    // ignored.
                    int pos = Int32.Parse(t.Value.Trim());
                    if (pos > 0 && pos < 100) {
                        if (pos < 25) t.AddField(Field.Track, 0.8);
                        else t.AddField(Field.Track, 0.4);
                    }
                } catch (FormatException) { /* ignore */ }

                // Tokens containing a letter followed by a colon, "mp3" or "download" get no text
                // score. Other tokens get a small bias toward title over artist over album, which
                // doubles when the trimmed text is longer than three characters. For example, "
                // Yellow " gets title 0.3, artist 0.2 and album 0.1.
                if (!Regex.Match(t.Value, @"([a-z]:)|(mp3s?)|(downloads?)", RegexOptions.IgnoreCase).Success) {
                    t.AddField(Field.Artist, 0.1);
                    t.AddField(Field.Title, 0.15);
                    t.AddField(Field.Album, 0.05);

                    if (t.Value.Trim().Length > 3) {
                        t.AddField(Field.Artist, 0.1);
                        t.AddField(Field.Title, 0.15);
                        t.AddField(Field.Album, 0.05);
                    }
                }
            }


            // In each pass, every remaining token claims its best field, and the highest-scoring
            // claimant per field wins, with later tokens winning ties. Winners are removed, their
            // fields are cleared from the other tokens, and tokens with no positive score are
            // dropped. Each pass therefore settles at least one field, and the loop ends when all
            // four fields are settled or no tokens remain.
            while (toks.Count > 0 && (winnerArtist == null || winnerAlbum == null || winnerTitle == null || winnerTrack == null)) {
                // loop through all toks
                foreach (Token t in toks) {
                    // check if they're possibly the best token for one of the fields
                    Field f = t.GetWinner();
                    switch (f) {
                        case Field.Artist:
                            if (winnerArtist == null || t.GetField(Field.Artist) >= winnerArtist.GetField(Field.Artist)) winnerArtist = t;
                            break;
                        case Field.Album:
                            if (winnerAlbum == null || t.GetField(Field.Album) >= winnerAlbum.GetField(Field.Album)) winnerAlbum = t;
                            break;
                        case Field.Title:
                            if (winnerTitle == null || t.GetField(Field.Title) >= winnerTitle.GetField(Field.Title)) winnerTitle = t;
                            break;
                        case Field.Track:
                            if (winnerTrack == null || t.GetField(Field.Track) >= winnerTrack.GetField(Field.Track)) winnerTrack = t;
                            break;
                        default: break;
                    }
                }

                // remove winner tokens and the fields that already have a winner
                if (winnerTitle != null) toks.Remove(winnerTitle);
                if (winnerArtist != null) toks.Remove(winnerArtist);
                if (winnerAlbum != null) toks.Remove(winnerAlbum);
                if (winnerTrack != null) toks.Remove(winnerTrack);

                foreach (Token t in toks) {
                    if (winnerTitle != null) t.RemoveField(Field.Title);
                    if (winnerArtist != null) t.RemoveField(Field.Artist);
                    if (winnerAlbum != null) t.RemoveField(Field.Album);
                    if (winnerTrack != null) t.RemoveField(Field.Track);
                }

                for (int i=0; i<toks.Count; i++) {
                    // remove all toks left over which "belong" to no field
                    if (((Token)toks[i]).GetWinner() == Field.None) {
                        // Stepping the index back keeps the element that shifts into this slot
                        // from being skipped.
                        toks.RemoveAt(i);
                        i--;
                    }
                }
            }

            // Replaces the winning text only where it fills a whole segment bounded by start,
            // backslash or hyphen on one side and backslash, hyphen or end on the other, keeping
            // those separators. The token's blanks are part of the match, so "Artist - 07 - Song"
            // becomes "%A-%N-%T".
            if (winnerArtist != null) pattern = Regex.Replace(pattern, @"(^|\\|-)("+EscapeRegex(winnerArtist.Value)+@")(\\|-|$)", @"$1%A$3");
            if (winnerAlbum != null) pattern = Regex.Replace(pattern, @"(^|\\|-)("+EscapeRegex(winnerAlbum.Value)+@")(\\|-|$)", @"$1%L$3");
            if (winnerTitle != null) pattern = Regex.Replace(pattern, @"(^|\\|-)("+EscapeRegex(winnerTitle.Value)+@")(\\|-|$)", @"$1%T$3");
            if (winnerTrack != null) pattern = Regex.Replace(pattern, @"(^|\\|-)("+EscapeRegex(winnerTrack.Value)+@")(\\|-|$)", @"$1%N$3");

            // Drops everything before the first placeholder, such as the drive and any unmatched
            // folders, and stores the rest as the pattern. If no placeholder was placed, IndexOf
            // returns -1 and Substring throws.
            this.pattern = pattern.Substring(pattern.IndexOf('%'), pattern.Length-pattern.IndexOf('%'));
        }

        /// <summary>
        /// Parses the filename with <see cref="Pattern"/>.
        /// </summary>
        public void ParseFilename() {
            string filename = this.filename;
            // The extension runs from the last dot to the end and includes the dot; the built
            // regex requires it at the very end.
            string extension = filename.Substring(filename.LastIndexOf('.'), filename.Length-filename.LastIndexOf('.'));
            // Escaping comes before placeholder expansion, so the named groups added next stay
            // active regex syntax while literal pattern text is matched as written.
            string pattern = FilenameParser.EscapeRegex(this.pattern);

            pattern = Regex.Replace(pattern, "%[a-z]", new MatchEvaluator(CapPlaceholder));
            // Each "%X" becomes a lazy named group X, so "%A - %T" becomes "(?<A>.*?) -
            // (?<T>.*?)". Only groups A, L, N, T, G, C and Y are read back.
            pattern = Regex.Replace(pattern, "%([A-Z])", "(?<$1>.*?)");
            // A leading backslash and the escaped extension anchor the pattern, so it must cover
            // whole trailing path segments. With ".mp3", "%A - %T" yields \\(?<A>.*?) -
            // (?<T>.*?)\.mp3$.
            pattern = @"\\"+pattern+@"\"+extension+"$"; // make $ dependant on extension

            // Only the local copy changes; the stored path keeps its underscores for GuessPattern
            // to handle itself.
            if (fixWhitespaces) filename = filename.Replace('_', ' ');

            // RightToLeft makes the search start from the end of the path, where the extension
            // anchor sits.
            Regex pat = new Regex(pattern, RegexOptions.IgnoreCase | RegexOptions.RightToLeft);
            Match m = pat.Match(filename);

            // If nothing matched, every group's Value is empty, so all fields become empty
            // strings.
            artist = m.Groups["A"].Value.Trim();
            album = m.Groups["L"].Value.Trim();
            try {
                // Converting through an int drops leading zeros, so "07" becomes "7". Empty or
                // non-numeric text throws FormatException and leaves track empty.
                track =  Convert.ToString(Convert.ToInt32(m.Groups["N"].Value.Trim()));
            }
            catch(FormatException) {
                track = "";
            }

            title = m.Groups["T"].Value.Trim();
            genre = m.Groups["G"].Value.Trim();
            comment = m.Groups["C"].Value.Trim();
            year = m.Groups["Y"].Value.Trim();

            // capitalize
            if (capitalize) {
                // Each run of non-whitespace goes through CapText, so "the BEATLES" becomes "The
                // Beatles".
                artist = Regex.Replace(artist, "[^\\s]+", new MatchEvaluator(CapText));
                album = Regex.Replace(album, "[^\\s]+", new MatchEvaluator(CapText));
                track = Regex.Replace(track, "[^\\s]+", new MatchEvaluator(CapText));
                title = Regex.Replace(title, "[^\\s]+", new MatchEvaluator(CapText));
                genre = Regex.Replace(genre, "[^\\s]+", new MatchEvaluator(CapText));
                comment = Regex.Replace(comment, "[^\\s]+", new MatchEvaluator(CapText));
                year = Regex.Replace(year, "[^\\s]+", new MatchEvaluator(CapText));
            }
        }
        #endregion

        #region Public Properties

        public string Artist {
            get {
                return artist;
            }
        }
        
        public string Title {
            get {
                return title;
            }
        }

        public string Album {
            get {
                return album;
            }
        }

        public string Comment {
            get {
                return comment;
            }
        }

        public string Year {
            get {
                return year;
            }
        }

        public string Track {
            get {
                return track;
            }
        }

        public string Genre {
            get {
                return genre;
            }
        }
        #endregion

        #region Public Options
        /// <summary>
        /// Gets or sets the filename pattern to parse. 
        /// </summary>
        public string Pattern {
            get {
                return pattern;
            }
            set {
                // GuessPattern also writes this field. Setting it does not reparse; call
                // ParseFilename afterwards.
                pattern = value;
            }
        }
        
        /// <summary>
        /// Gets or sets a value indicating whether to capitalize the first letter of 
        /// every word and make single caps lowercase.
        /// </summary>
        public bool Capitalize {
            get {
                return capitalize;
            }
            set {
                // The constructor's first parse always capitalizes; a new value applies from the
                // next ParseFilename.
                capitalize = value;
            }
        }
        
        /// <summary>
        /// Gets or sets a value indicating whether to replace all underscores with blanks.
        /// </summary>
        public bool FixWhitespaces {
            get {
                return fixWhitespaces;
            }
            set {
                // The constructor's first parse always replaces underscores; a new value applies
                // from the next ParseFilename.
                fixWhitespaces = value;
            }
        }
        #endregion
    }

}
