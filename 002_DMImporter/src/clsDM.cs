/*
 * Parses fixed-column DM map records from a text file into one reusable holder per record type,
 * one line at a time. A caller opens the file with OpenRead, moves forward with ReadLine, gets the
 * record code from ReadDataType, then calls ReadData with that code; ReadData resets the matching
 * holder and parses the current line plus any follow-on lines it consumes. The M record must be
 * read before element, grid or TIN records, because their coordinates are offsets from the M
 * record's lower-left point, scaled by its unit through ToM. H records fill two shared header
 * holders that later element records inherit from, and the Get and HasZ methods expose the last
 * parsed values per type. Soft problems go to Importer's message and log sinks; fatal ones are
 * thrown with the current line stored in the exception's Source.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.IO;
using System.Diagnostics;
using OBVOZO.ArcGIS.DMImporter;

/// <summary>
/// Keeps exactly one holder per record type, so each ReadData call for a type overwrites the values
/// left by the previous record of that type; callers must take what they need before reading the
/// next record of the same type.
/// </summary>
class clsDM
{
    /// <summary>
    /// Record codes registered by the constructor, in the order I, M, E1 to E8, G, T. H is handled
    /// by ReadData and the Get methods but is not in this list.
    /// </summary>
    public List<string> m_TypeLst = new List<string>();
    /// <summary>
    /// Public per-type holders; a caller reads the fields of the matching holder directly after
    /// ReadData returns 1 for that type.
    /// </summary>
    public clsDM_I m_I = new clsDM_I();
    public clsDM_M m_M = new clsDM_M();
    public clsDM_E1 m_E1 = new clsDM_E1();
    public clsDM_E2 m_E2 = new clsDM_E2();
    public clsDM_E3 m_E3 = new clsDM_E3();
    public clsDM_E4 m_E4 = new clsDM_E4();
    public clsDM_E5 m_E5 = new clsDM_E5();
    public clsDM_E6 m_E6 = new clsDM_E6();
    public clsDM_E7 m_E7 = new clsDM_E7();
    public clsDM_E8 m_E8 = new clsDM_E8();
    public clsDM_G m_G = new clsDM_G();
    public clsDM_T m_T = new clsDM_T();
    /// <summary>
    /// Header from the most recent H record whose level field (bytes 16-17) is 1. ReadDM_E hands it
    /// to Save on every element record, so its values are the starting point for each element
    /// header.
    /// </summary>
    private clsDMHead m_HL = new clsDMHead();
    /// <summary>
    /// Header from the most recent H record with any other level. Element records of level 3 merge
    /// from it, but only once its record type field has been filled by ReadHead.
    /// </summary>
    private clsDMHead m_HG = new clsDMHead();
    private clsString oString = new clsString();
    private clsAoNumeric AoNumeric = new clsAoNumeric();

    /// <summary>
    /// When set, the next ReadLine call returns true without reading, so the current line is
    /// processed again; ReadLine clears it on use, and Reset and OpenRead clear it as well.
    /// </summary>
    private bool m_blCancelRead;
    /// <summary>
    /// Path of the open file. The M parser uses its name without extension as the sheet id when the
    /// record's own id field is blank.
    /// </summary>
    private string m_strFile = null;
    private System.IO.StreamReader m_fileReader = null;
    /// <summary>
    /// The current raw line; every parser cuts its columns from it and every exception handler
    /// copies it into Source. After ReadLine hits end of file it is null.
    /// </summary>
    private string m_strLine = null;
    /// <summary>
    /// Number of ReadLine attempts since the file was opened, including the attempt that hit end of
    /// file; CloseRead sets it back to 0.
    /// </summary>
    private long m_lngLine = 0;
    /// <summary>
    /// Only the value "JIS" changes behaviour: the M record's name, title, text and organisation
    /// fields and E7 annotation text are then passed through J2UC. The file itself is decoded as
    /// shift_jis whatever this holds.
    /// </summary>
    private string m_strInLang = "SJIS";

    public string InLang { get => m_strInLang; set => m_strInLang = value; }

    /// <summary>
    /// Fills m_TypeLst; the holders themselves are created by their field initialisers before this
    /// body runs.
    /// </summary>
    public clsDM()
    {
        m_TypeLst.Add("I");
        m_TypeLst.Add("M");
        m_TypeLst.Add("E1");
        m_TypeLst.Add("E2");
        m_TypeLst.Add("E3");
        m_TypeLst.Add("E4");
        m_TypeLst.Add("E5");
        m_TypeLst.Add("E6");
        m_TypeLst.Add("E7");
        m_TypeLst.Add("E8");
        m_TypeLst.Add("G");
        m_TypeLst.Add("T");
    }

    /// <summary>
    /// Closes any open reader, which also zeroes the line counter, and clears a pending cancel so
    /// another file can be opened. The record holders keep their last values.
    /// </summary>
    public bool Reset()
    {
        CloseRead();
        m_blCancelRead = false;

        return true;
    }

    /// <summary>
    /// Returns LAYER of the last record parsed for the given code, or 0 for I, M, E8 and unknown
    /// codes. For H the level reported by GetDataLvl("H") chooses the holder: 1 gives m_HL.LAYER
    /// and anything else m_HG.LAYER. Example: with m_HG.shtLvl 2 the answer is m_HG.LAYER; with
    /// m_HG.shtLvl 0 and m_HL.shtLvl 1 it is m_HL.LAYER.
    /// </summary>
    public Int16 GetLayerCode(string strType)
    {
        try
        {
            switch (strType)
            {
                case "E1":
                    return m_E1.LAYER;

                case "E2":
                    return m_E2.LAYER;

                case "E3":
                    return m_E3.LAYER;

                case "E4":
                    return m_E4.LAYER;

                case "E5":
                    return m_E5.LAYER;

                case "E6":
                    return m_E6.LAYER;

                case "E7":
                    return m_E7.LAYER;

                case "G":
                    return m_G.LAYER;

                case "T":
                    return m_T.LAYER;

                case "H":
                    if (GetDataLvl(strType) == 1)
                    {
                        return m_HL.LAYER;
                    }
                    else
                    {
                        return m_HG.LAYER;
                    }
            }
            return 0;
        }
        catch (Exception ex)
        {
            // The offending line is written into Source before rethrowing, so whoever catches the
            // exception can report which line failed; the bare throw keeps the original stack
            // trace.
            ex.Source = "'" + m_strLine + "'";
            throw;
        }
    }

    /// <summary>
    /// Returns the hierarchy level field of the last record of the given code, or 0 for I, M, E8
    /// and unknown codes.
    /// </summary>
    public Int16 GetDataLvl(string strType)
    {
        try
        {
            switch (strType)
            {
                case "E1":
                    return m_E1.shtLvl;

                case "E2":
                    return m_E2.shtLvl;

                case "E3":
                    return m_E3.shtLvl;

                case "E4":
                    return m_E4.shtLvl;

                case "E5":
                    return m_E5.shtLvl;

                case "E6":
                    return m_E6.shtLvl;

                case "E7":
                    return m_E7.shtLvl;

                case "G":
                    return m_G.shtLvl;

                case "T":
                    return m_T.shtLvl;

                case "H":
                    // The group header wins whenever its level is positive, so a later level-1 H
                    // record does not change this answer while m_HG still holds a positive level.
                    if (m_HG.shtLvl > 0) return m_HG.shtLvl;
                    return m_HL.shtLvl;
            }
            return 0;
        }
        catch (Exception ex)
        {
            ex.Source = "'" + m_strLine + "'";
            throw;
        }
    }
    /// <summary>
    /// True only for E1 to E6 whose data kind field is 3, the kind ReadFig reads as X, Y, Z
    /// triples; E7, E8, G, T, H and unknown codes give false.
    /// </summary>
    public bool HasZ(string strType)
    {
        try
        {
            switch (strType)
            {
                case "E1":
                    return (m_E1.shtDataKbn == 3);

                case "E2":
                    return (m_E2.shtDataKbn == 3);

                case "E3":
                    return (m_E3.shtDataKbn == 3);

                case "E4":
                    return (m_E4.shtDataKbn == 3);

                case "E5":
                    return (m_E5.shtDataKbn == 3);

                case "E6":
                    return (m_E6.shtDataKbn == 3);

                default:
                    return false;
            }
        }
        catch (Exception ex)
        {
            ex.Source = "'" + m_strLine + "'";
            throw;
        }
    }
    /// <summary>
    /// Returns the point holder of E5, E6 or E7 and null for every other code. E5 fills it from the
    /// first figure point, while E6 and E7 get it from the X and Y columns of the element header in
    /// ReadDM_E.
    /// </summary>
    public clsDMPoint GetPoint(string strType)
    {
        try
        {
            clsDMPoint pPoint;

            switch (strType)
            {
                case "E5":
                    pPoint = m_E5.pPnt;
                    break;

                case "E6":
                    pPoint = m_E6.pPnt;
                    break;

                case "E7":
                    pPoint = m_E7.pPnt;
                    break;

                default:
                    return null;
            }
            return pPoint;
        }
        catch (Exception)
        {
            throw;
        }
    }
    /// <summary>
    /// Returns the vertex holder of M or E1 to E4 and null for every other code. For M the parser
    /// adds five vertices, the sheet corners closed back on the lower-left one.
    /// </summary>
    public clsDMPoly GetPoly(string strType)
    {
        try
        {
            clsDMPoly pPoly;

            switch (strType)
            {
                case "M":
                    pPoly = m_M.pPoly;
                    break;

                case "E1":
                    pPoly = m_E1.pPoly;
                    break;

                case "E2":
                    pPoly = m_E2.pPoly;
                    break;

                case "E3":
                    pPoly = m_E3.pPoly;
                    break;

                case "E4":
                    pPoly = m_E4.pPoly;
                    break;

                default:
                    return null;
            }

            return pPoly;
        }
        catch (Exception)
        {
            throw;
        }
    }
    /// <summary>
    /// Line counter for progress and error reports; because it counts attempts, after end of file
    /// it is one past the last real line.
    /// </summary>
    public long PosRead
    {
        get
        {
            return m_lngLine;
        }
    }

    /// <summary>
    /// The raw current line, null after end of file.
    /// </summary>
    public string CurrentRead
    {
        get
        {
            return m_strLine;
        }
    }

    /// <summary>
    /// Closes any previous file, zeroes the counter, clears the cancel flag and remembers the path,
    /// then opens the file. It returns true or lets the StreamReader exception escape, for example
    /// for a missing file; it never returns false.
    /// </summary>
    public bool OpenRead(string strFile)
    {
        try
        {
            CloseRead();
            m_lngLine = 0;
            m_strFile = strFile;
            m_blCancelRead = false;

            m_fileReader = new System.IO.StreamReader(strFile, Encoding.GetEncoding("shift_jis"));

        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Zeroes the counter even when nothing is open. The reader is set to null after disposal, so a
    /// second call finds nothing to close.
    /// </summary>
    public bool CloseRead()
    {
        try
        {
            m_lngLine = 0;
            if (null != m_fileReader)
            {
                m_fileReader.Close();
                m_fileReader.Dispose();
                m_fileReader = null;
            }
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Reads the next line into m_strLine and returns false at end of file. With blSkip false each
    /// line is taken as it is. With blSkip true, lines are read until one still has content after
    /// removing spaces and the character 0; the kept line has control codes removed first. Example:
    /// "  00 0" is skipped, " 0A" is kept. Every line read, kept or skipped, increments the
    /// counter.
    /// </summary>
    public bool ReadLine(bool blSkip)
    {
        try
        {
            // A cancel request turns exactly one call into a no-op: the current line and the
            // counter stay as they were.
            if (m_blCancelRead)
            {
                m_blCancelRead = false;
                return true;
            }

            if (!blSkip)
            {
                m_lngLine += 1;
                // A null result marks end of file; the counter was already incremented, which is
                // why PosRead counts the failed attempt.
                m_strLine = m_fileReader.ReadLine();
                if (null == m_strLine) return false;
            }
            else
            {
                // Starting from an empty string forces at least one read, since an empty string
                // passes the blank test of the loop.
                m_strLine = "";
                // The blank test runs on the line after control codes were removed, so a line
                // holding only control codes, spaces and zeros is also skipped.
                while(m_strLine.Replace(" ", "").Replace("0","") == "")
                {
                    m_lngLine += 1;
                    m_strLine = m_fileReader.ReadLine();
                    if (null == m_strLine) return false;
                    m_strLine = oString.RemoveCtrlCode(m_strLine);
                }
            }
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }
    /// <summary>
    /// Returns the record code from the first two characters of the current line, trimmed, so "M "
    /// gives "M" and "E1" stays "E1". With nochk the trimmed text is returned unchecked, even when
    /// empty. Otherwise an empty code, or one whose first character fails IsAlpha, throws. The
    /// current line must hold at least two characters or Substring throws.
    /// </summary>
    public string ReadDataType(bool nochk = false)
    {
        try
        {
            string strLine;

            strLine = m_strLine.Substring(0, 2).Trim();

            if (nochk) return strLine;

            //データレコードタイプがない
            if(string.IsNullOrEmpty(strLine))
            {
                throw new Exception("DM レコード タイプが認識できません");
            }
            //データレコード形式, 0-9, A-Z, a-z 以外
            if(!(oString.IsAlpha(strLine, 0)))
            {
                throw new Exception("DM レコード タイプが認識できません");
            }
            return strLine;
        }
        catch (Exception)
        {
            throw;
        }
    }


    /// <summary>
    /// Parses the current line as the given record code after resetting that code's holder. Returns
    /// 1 on success, -1 when the code's parser returns false (another record type on the line, end
    /// of file inside follow-on lines, an unsupported figure kind, or any soft check failing in M),
    /// and 0 for codes it does not handle, without reading anything.
    /// </summary>
    public int ReadData(string strType)
    {
        try
        {
            switch (strType)
            {
                case "I":
                    m_I.Reset();
                    if (!ReadData(ref m_I)) return -1;
                    break;

                case "M":
                    m_M.Reset();
                    if (!ReadData(ref m_M)) return -1;
                    break;

                case "E1":
                    m_E1.Reset();
                    if (!ReadData(ref m_E1)) return -1;
                    break;

                case "E2":
                    m_E2.Reset();
                    if (!ReadData(ref m_E2)) return -1;
                    break;

                case "E3":
                    m_E3.Reset();
                    if (!ReadData(ref m_E3)) return -1;
                    break;

                case "E4":
                    m_E4.Reset();
                    if (!ReadData(ref m_E4)) return -1;
                    break;

                case "E5":
                    m_E5.Reset();
                    if (!ReadData(ref m_E5)) return -1;
                    break;

                case "E6":
                    m_E6.Reset();
                    if (!ReadData(ref m_E6)) return -1;
                    break;

                case "E7":
                    m_E7.Reset();
                    if (!ReadData(ref m_E7)) return -1;
                    break;

                case "E8":
                    m_E8.Reset();
                    if (!ReadData(ref m_E8)) return -1;
                    break;

                case "G":
                    m_G.Reset();
                    if (!ReadData(ref m_G)) return -1;
                    break;

                case "T":
                    m_T.Reset();
                    if (!ReadData(ref m_T)) return -1;
                    break;

                case "H":
                    // Bytes 16-17 hold the hierarchy level, the same offset ReadHead stores in
                    // shtLvl; level 1 goes to m_HL and any other value to m_HG. The line must
                    // reach byte 17 for Substring to succeed.
                    if (oString.ToSht(m_strLine.Substring(16, 2).Trim()) == 1)
                    {
                        m_HL.Reset();
                        if (!ReadHead(ref m_HL)) return -1;
                    }
                    else
                    {
                        m_HG.Reset();
                        if (!ReadHead(ref m_HG)) return -1;
                    }
                    break;

                default:
                    return 0;
            }
            return 1;
        }
        catch (Exception ex)
        {
            ex.Source = "'" + m_strLine + "'";
            throw;
        }
    }

    private bool ReadData(ref clsDM_I pData)
    {
        //  I 記録

        Int16 lngPos;
        Int16 lngLen;

        try
        {
            if (ReadDataType() != "I") return false;

            lngPos = 37;
            lngLen = 2;
            pData.shtRecCnt = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = 39;
            lngLen = 4;
            pData.shtCdCnt = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            // The sum is evaluated on each pass; both counts are Int16 and the loop index is Int16
            // too.
            for (Int16 i = 0; i < pData.shtRecCnt + pData.shtCdCnt; i++)
            {
                if (!ReadLine(false)) return false;
            }
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Parses the multi-line M record: a header line with identity and scale, a corner line with
    /// coordinates, counts and unit, a line of adjacent sheet ids, then for the original and each
    /// edit a metadata line, a fraction line and the photo lines. Failures in the corner line
    /// throw; from the adjacent-id line on, soft checks clear the return value and an exception
    /// becomes a warning, but the corner point and polygon are still built.
    /// </summary>
    private bool ReadData(ref clsDM_M pData)
    {
        // M 記録

        bool blSucceeded = true;

        Int32 lngPos;
        Int32 lngLen;
        double dblLeft = 0;
        double dblBottom = 0;
        double dblRight = 0;
        double dblTop = 0;

        // 端数処理値
        double plsRx = 0;
        // The eight fraction fields, read from the fraction line and added to the corner values
        // only when all eight parsed.
        double plsRy = 0;
        double plsUx = 0;
        double plsUy = 0;
        // True only when every fraction field of the latest pass parsed; blank fields parse as 0
        // and keep it true.
        bool hasLCRKM = false;
        bool blParsed;

        try
        {
            // A line of another type throws here instead of returning false, so a -1 from ReadData
            // for M never means a wrong record type.
            if (ReadDataType() != "M") throw new Exception("図郭レコードではありません:" + m_strLine);
            
            //図郭識別番号
            lngPos = 2;
            lngLen = 8;
            pData.strId = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();

            //図郭識別番号が空白の場合は代用する
            if (string.IsNullOrEmpty(pData.strId))
            {
                // The file name fallback takes at most 24 bytes; the warning is issued, and the
                // result of the alphanumeric check below is ignored, so parsing goes on either
                // way.
                pData.strId = oString.SubStringB(System.IO.Path.GetFileNameWithoutExtension(m_strFile), 0, 24);
                string msg = "[図郭識別番号] が存在しないためファイル名で代用します";
                if (null != Importer.GPMessages) Importer.GPMessages.AddWarning(msg);
                if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Warning);
            }
            chkAlphaNumeric(pData.strId, "図郭識別番号", true);
            // Header byte layout: id 2-9, name 10-29, scale 30-34, title 35-64, edit count 65-66,
            // version 67.
            lngPos = lngPos + lngLen;

            //モデル名
            lngLen = 20;
            pData.strName = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            if (m_strInLang == "JIS") pData.strName = oString.J2UC(pData.strName);
            lngPos = lngPos + lngLen;

            //地図情報レベル
            lngLen = 5;
            // Scale must be a positive multiple of 500, so 500, 1000 and 2500 pass and 750 fails.
            // Text that does not convert leaves lngScale at 0; a converted value that fails the
            // rule, such as 750, is kept. Both cases only warn, and both later select the
            // divide-by-1000 fraction rule.
            parseVal<Int64>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.lngScale, "地図情報レベル", EventLogEntryType.Warning, false, v => (v >= 500 && v % 500 == 0));
            lngPos = lngPos + lngLen;

            //地図名称
            lngLen = 30;
            pData.strTitle = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            if (m_strInLang == "JIS") pData.strTitle = oString.J2UC(pData.strTitle);
            lngPos = lngPos + lngLen;

            //修正回数
            lngLen = 2;
            // Blank gives 0 and passes; a negative or unconvertible value warns, is forced to 0
            // and clears blSucceeded, so the edit loop below still runs once.
            if (!parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtEditCnt, "修正回数", EventLogEntryType.Warning, true, v => (v >= 0)))
            {
                pData.shtEditCnt = 0;
                blSucceeded = false;
            }
            
            lngPos = lngPos + lngLen;

            //データバージョン
            lngLen = 1;
            // 1:長尺 2:短尺 ※製品仕様書では1:長尺 0:短尺
            parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtVer, "バージョン", EventLogEntryType.Warning, true, v => (v <= 1));

            // The corner line must follow; end of file here returns false before any corner is
            // stored.
            if (!ReadLine(false)) return false;

            lngPos = 0;
            lngLen = 7;
            double leftBottomXKM = 0;
            // Corner fields are 7 bytes at 0, 7, 14 and 21 and use Error severity with the default
            // nullable flag, so a blank field becomes 0 while unconvertible text is logged and
            // thrown out of this method.
            parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out leftBottomXKM, "図郭座標左下X", EventLogEntryType.Error);
            lngPos = lngPos + lngLen;
            lngLen = 7;
            double leftBottomYKM = 0;
            parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out leftBottomYKM, "図郭座標左下Y", EventLogEntryType.Error);
            lngPos = lngPos + lngLen;
            lngLen = 7;
            double rightTopXKM = 0;
            parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out rightTopXKM, "図郭座標右上X", EventLogEntryType.Error);
            lngPos = lngPos + lngLen;
            lngLen = 7;
            double rightTopYKM = 0;
            parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out rightTopYKM, "図郭座標右上Y", EventLogEntryType.Error);

            // Equal lower-left and upper-right values would give a sheet of zero width or height,
            // so this throws; two blank X fields both read as 0 and trigger it.
            if(leftBottomXKM == rightTopXKM)
            {
                throw new Exception("[図郭座標左下X] と[図郭座標右上X] が一致しています:" + leftBottomXKM.ToString());
            }
            if (leftBottomYKM == rightTopYKM)
            {
                throw new Exception("[図郭座標左下Y] と[図郭座標右上Y] が一致しています:" + leftBottomYKM.ToString());
            }

            // Three bytes after the last corner field are skipped, so the element count starts at
            // byte 31; the record count follows at 37, the unit at 44 and the four optional
            // corners at 47, 54, 61 and 68.
            lngPos = lngPos + lngLen + 3;

            lngLen = 6;
            // Both counts use Error severity with nullable false, so a blank field, unconvertible
            // text or a value of 0 or less throws.
            parseVal<Int64>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.lngElmCnt, "要素数", EventLogEntryType.Error, false, v => (v > 0));
            lngPos = lngPos + lngLen;

            //レコード数
            lngLen = 7;
            parseVal<Int64>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.lngRecCnt,"レコード数", EventLogEntryType.Error, false, v=> (v > 0));
            lngPos = lngPos + lngLen;

            //座標値単位
            lngLen = 3;
            // Units 1, 10 and 999 pass; any other converted value is kept with a warning, and ToM
            // divides only for 1 and 10.
            parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtUnit, "座標値の単位", EventLogEntryType.Warning, false, v => (v == 1 || v == 10 || v == 999));
            lngPos = lngPos + lngLen;

            lngLen = 7;
            // 図郭座標左上X
            double leftUpXKM = 0;
            // Each optional corner falls back when it reads as 0, blank or not: upper-left takes
            // lower-left X and upper-right Y, lower-right takes upper-right X and lower-left Y.
            // Example: lower-left (-12, 30) and upper-right (-11, 31) with blanks give upper-left
            // (-12, 31) and lower-right (-11, 30).
            parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out leftUpXKM, "図郭座標左上X", EventLogEntryType.Warning, true);
            if (leftUpXKM == 0) leftUpXKM = leftBottomXKM;
            lngPos = lngPos + lngLen;

            lngLen = 7;
            // 図郭座標左上Y
            double leftUpYKM = 0;
            parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out leftUpYKM, "図郭座標左上Y", EventLogEntryType.Warning, true);
            if (leftUpYKM == 0) leftUpYKM = rightTopYKM;
            lngPos = lngPos + lngLen;

            lngLen = 7;
            // 図郭座標右下X
            double rightBottomXKM = 0;
            parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out rightBottomXKM, "図郭座標右下X", EventLogEntryType.Warning, true);
            if (rightBottomXKM == 0) rightBottomXKM = rightTopXKM;
            lngPos = lngPos + lngLen;

            lngLen = 7;
            // 図郭座標右下Y
            double rightBottomYKM = 0;
            parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out rightBottomYKM, "図郭座標右下Y", EventLogEntryType.Warning, true);
            if (rightBottomYKM == 0) rightBottomYKM = leftBottomYKM;

            // 行番号(非サポート)

            try
            {
                #region 第2行
                // From here on an exception becomes a warning plus a false result instead of
                // propagating, so the corner polygon below is still produced from the values read
                // so far; end of file still returns false at once.
                if (!ReadLine(false)) return false;

                lngPos = 0;
                lngLen = 8;
                // Eight adjacent sheet ids of 8 bytes each start at bytes 0, 8 and so on up to 56.
                // Blank ids pass the check; an id with other characters only adds an information
                // message and clears blSucceeded.
                pData.strNid1 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                blSucceeded &= chkAlphaNumeric(pData.strNid1, "隣接図郭識別番号1");

                lngPos = lngPos + lngLen;
                lngLen = 8;
                pData.strNid2 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                blSucceeded &= chkAlphaNumeric(pData.strNid2, "隣接図郭識別番号2");

                lngPos = lngPos + lngLen;
                lngLen = 8;
                pData.strNid3 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                blSucceeded &= chkAlphaNumeric(pData.strNid3, "隣接図郭識別番号3");

                lngPos = lngPos + lngLen;
                lngLen = 8;
                pData.strNid4 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                blSucceeded &= chkAlphaNumeric(pData.strNid4, "隣接図郭識別番号4");

                lngPos = lngPos + lngLen;
                lngLen = 8;
                pData.strNid5 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                blSucceeded &= chkAlphaNumeric(pData.strNid5, "隣接図郭識別番号5");

                lngPos = lngPos + lngLen;
                lngLen = 8;
                pData.strNid6 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                blSucceeded &= chkAlphaNumeric(pData.strNid6, "隣接図郭識別番号6");

                lngPos = lngPos + lngLen;
                lngLen = 8;
                pData.strNid7 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                blSucceeded &= chkAlphaNumeric(pData.strNid7, "隣接図郭識別番号7");

                lngPos = lngPos + lngLen;
                lngLen = 8;
                pData.strNid8 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                blSucceeded &= chkAlphaNumeric(pData.strNid8, "隣接図郭識別番号8");
                #endregion

                // Runs shtEditCnt + 1 times, once for the original and once per edit, each pass
                // reading its own metadata line, fraction line and shtPhRec photo lines. Every
                // pass writes the same fields, so only the last pass's values survive; the suffix
                // added to field names in messages tells passes apart. Example: shtEditCnt 2 gives
                // three passes.
                for (Int16 i = 0; i <= pData.shtEditCnt; i++)
                {
                    string strEdt = 0 < i ? "(修正" + i.ToString() + ")" : "";
                    #region 第3行
                    if (!ReadLine(false)) return false;

                    lngPos = 0;
                    lngLen = 4;
                    // Metadata layout: created year-month 0-3, survey year-month 4-7, course count
                    // 8, photo record count 9, two 30-byte texts at 10 and 40, then three 1-byte
                    // codes at 70, 71 and 72.
                    pData.strCrYYMM = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                    blSucceeded &= chkNengetu(pData.strCrYYMM, "作成年月" + strEdt);


                    lngPos = lngPos + lngLen;
                    lngLen = 4;
                    pData.strInYYMM = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                    blSucceeded &= chkNengetu(pData.strInYYMM, "現地調査年月" + strEdt);

                    lngPos = lngPos + lngLen;
                    lngLen = 1;
                    blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtPhCrs, "撮影コース数" + strEdt, EventLogEntryType.Warning, true );

                    lngPos = lngPos + lngLen;
                    lngLen = 1;
                    blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtPhRec, "撮影レコード数" + strEdt, EventLogEntryType.Warning, true);
                    // Course count and photo record count must be both zero or both positive; a
                    // mismatch only warns, and the photo loop below still follows shtPhRec.
                    if (pData.shtPhCrs > 0 && pData.shtPhRec == 0)
                    {
                        string msg = "[撮影コース数](" + pData.shtPhCrs.ToString() + ") が存在するが[撮影レコード数](0) が存在しません";
                        if (null != Importer.GPMessages) Importer.GPMessages.AddWarning(msg);
                        if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Warning);
                        blSucceeded = false;
                    }
                    if (pData.shtPhCrs == 0 && pData.shtPhRec > 0)
                    {
                        string msg = "[撮影レコード数](" + pData.shtPhRec.ToString() + ") が存在するが[撮影コース数](0) が存在しません";
                        if (null != Importer.GPMessages) Importer.GPMessages.AddWarning(msg);
                        if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Warning);
                        blSucceeded = false;
                    }

                    lngPos = lngPos + lngLen;
                    lngLen = 30;
                    pData.strInpMc = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                    if (m_strInLang == "JIS") pData.strInpMc = oString.J2UC(pData.strInpMc);

                    lngPos = lngPos + lngLen;
                    lngLen = 30;
                    pData.strAppNo = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                    if (m_strInLang == "JIS") pData.strAppNo = oString.J2UC(pData.strAppNo);

                    lngPos = lngPos + lngLen;
                    lngLen = 1;
                    // Accepted ranges: 0 to 3 here, 0 or 1 for the next code, and 0 to 3 or 9 for
                    // the last; the last two report with Information severity, so they add plain
                    // messages instead of warnings.
                    blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtSprfCd, "測地成果識別コード" + strEdt, EventLogEntryType.Warning, true, v => (0 <= v && v <= 3));

                    lngPos = lngPos + lngLen;
                    lngLen = 1;
                    blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtSepCd, "図郭識別コード" + strEdt, EventLogEntryType.Information, true, v => (v == 0 || v == 1));

                    lngPos = lngPos + lngLen;
                    lngLen = 1;
                    blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtCnvCd, "変換手法識別コード" + strEdt, EventLogEntryType.Information, true, v => ((0 <= v && v <= 3) || v == 9));
                    #endregion

                    #region 第4行
                    if (!ReadLine(false)) return false;

                    lngPos = 0;
                    lngLen = 40;
                    // Organisation text fills bytes 0-39; eight 4-byte fraction fields follow from
                    // byte 40 to 68, in the order lower-left X and Y, upper-right X and Y,
                    // upper-left X and Y, lower-right X and Y.
                    pData.strOgnz = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                    if (m_strInLang == "JIS") pData.strOgnz = oString.J2UC(pData.strOgnz);

                    // Set to true at the start of each pass, so only the last pass decides whether
                    // fractions are applied.
                    hasLCRKM = true;

                    lngPos = lngPos + lngLen;
                    lngLen = 4;
                    blParsed = parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out dblLeft, "図郭座標端数左下X" + strEdt, EventLogEntryType.Warning, true );
                    blSucceeded &= blParsed;
                    hasLCRKM &= blParsed;

                    lngPos = lngPos + lngLen;
                    lngLen = 4;
                    blParsed = parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out dblBottom, "図郭座標端数左下Y" + strEdt, EventLogEntryType.Warning, true);
                    blSucceeded &= blParsed;
                    hasLCRKM &= blParsed;

                    lngPos = lngPos + lngLen;
                    lngLen = 4;
                    blParsed = parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out dblRight, "図郭座標端数右上X" + strEdt, EventLogEntryType.Warning, true);
                    blSucceeded &= blParsed;
                    hasLCRKM &= blParsed;

                    lngPos = lngPos + lngLen;
                    lngLen = 4;
                    blParsed = parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out dblTop, "図郭座標端数右上Y" + strEdt, EventLogEntryType.Warning, true);
                    blSucceeded &= blParsed;
                    hasLCRKM &= blParsed;

                    lngPos = lngPos + lngLen;
                    lngLen = 4;
                    blParsed = parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out plsUx, "図郭座標端数左上X" + strEdt, EventLogEntryType.Warning, true);
                    blSucceeded &= blParsed;
                    hasLCRKM &= blParsed;

                    lngPos = lngPos + lngLen;
                    lngLen = 4;
                    blParsed = parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out plsUy, "図郭座標端数左上Y" + strEdt, EventLogEntryType.Warning, true);
                    blSucceeded &= blParsed;
                    hasLCRKM &= blParsed;

                    lngPos = lngPos + lngLen;
                    lngLen = 4;
                    blParsed = parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out plsRx, "図郭座標端数右下X" + strEdt, EventLogEntryType.Warning, true);
                    blSucceeded &= blParsed;
                    hasLCRKM &= blParsed;

                    lngPos = lngPos + lngLen;
                    lngLen = 4;
                    blParsed = parseVal<double>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out plsRy, "図郭座標端数右下Y" + strEdt, EventLogEntryType.Warning, true);
                    blSucceeded &= blParsed;
                    hasLCRKM &= blParsed;

                    #endregion

                    #region 第5行から

                    // Every photo line is read so the file position stays correct, but only the
                    // first is parsed. It holds three groups of course 4, year-month 4, scale 5,
                    // count 1, start 4 and end 4 bytes, starting at bytes 0, 22 and 44.
                    for (int j = 0; j < pData.shtPhRec; j++)
                    {
                        if (!ReadLine(false)) return false;

                        // 1レコード目のみとする。たまにレコード数が1あるのに0を設定しているものがあるため
                        //複数レコードは非サポート
                        if (j > 0) continue;

                        lngPos = 0;
                        lngLen = 4;
                        pData.strPhCrs1 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                        blSucceeded &= chkAlphaNumeric(pData.strPhCrs1, "撮影コース番号1" + strEdt);

                        lngPos = lngPos + lngLen;
                        lngLen = 4;
                        pData.strPhYM1 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                        blSucceeded &= chkNengetu(pData.strPhYM1, "撮影年月1" + strEdt);

                        lngPos = lngPos + lngLen;
                        lngLen = 5;
                        blSucceeded &= parseVal<Int64>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.lngPhScl1, "写真縮尺1" + strEdt, EventLogEntryType.Information, true);

                        lngPos = lngPos + lngLen;
                        lngLen = 1;
                        blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtPhCnt1, "写真枚数1" + strEdt, EventLogEntryType.Information, true);

                        lngPos = lngPos + lngLen;
                        lngLen = 4;
                        blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtPhStrt1, "写真始点番号1" + strEdt, EventLogEntryType.Information, true);

                        lngPos = lngPos + lngLen;
                        lngLen = 4;
                        blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtPhEnd1, "写真終点番号1" + strEdt, EventLogEntryType.Information, true);

                        lngPos = lngPos + lngLen;
                        lngLen = 4;
                        pData.strPhCrs2 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                        blSucceeded &= chkAlphaNumeric(pData.strPhCrs2, "撮影コース番号2" + strEdt);

                        lngPos = lngPos + lngLen;
                        lngLen = 4;
                        pData.strPhYM2 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                        blSucceeded &= chkNengetu(pData.strPhYM2, "撮影年月2" + strEdt);

                        lngPos = lngPos + lngLen;
                        lngLen = 5;
                        blSucceeded &= parseVal<Int64>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.lngPhScl2, "写真縮尺2" + strEdt, EventLogEntryType.Information, true);

                        lngPos = lngPos + lngLen;
                        lngLen = 1;
                        blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtPhCnt2, "写真枚数2" + strEdt, EventLogEntryType.Information, true);

                        lngPos = lngPos + lngLen;
                        lngLen = 4;
                        blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtPhStrt2, "写真始点番号2" + strEdt, EventLogEntryType.Information, true);

                        lngPos = lngPos + lngLen;
                        lngLen = 4;
                        blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtPhEnd2, "写真終点番号2" + strEdt, EventLogEntryType.Information, true);

                        lngPos = lngPos + lngLen;
                        lngLen = 4;
                        pData.strPhCrs3 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                        blSucceeded &= chkAlphaNumeric(pData.strPhCrs3, "撮影コース番号3" + strEdt);

                        lngPos = lngPos + lngLen;
                        lngLen = 4;
                        pData.strPhYM3 = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
                        blSucceeded &= chkNengetu(pData.strPhYM3, "撮影年月3" + strEdt);


                        lngPos = lngPos + lngLen;
                        lngLen = 5;
                        blSucceeded &= parseVal<Int64>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.lngPhScl3, "写真縮尺3" + strEdt, EventLogEntryType.Information, true);

                        lngPos = lngPos + lngLen;
                        lngLen = 1;
                        blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtPhCnt3, "写真枚数3" + strEdt, EventLogEntryType.Information, true);

                        lngPos = lngPos + lngLen;
                        lngLen = 4;
                        blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtPhStrt3, "写真始点番号3" + strEdt, EventLogEntryType.Information, true);

                        lngPos = lngPos + lngLen;
                        lngLen = 4;
                        blSucceeded &= parseVal<Int16>(oString.SubStringB(m_strLine, lngPos, lngLen).Trim(), out pData.shtPhEnd3, "写真終点番号3" + strEdt, EventLogEntryType.Information, true );

                    }

                    #endregion
                }
                
            }
            catch (Exception ex)
            {
                // The message goes to the GP messages only, not to the log, and the false result
                // makes ReadData return -1.
                if (null != Importer.GPMessages) Importer.GPMessages.AddWarning(ex.Message);
                blSucceeded = false;
            }

            // 図郭座標計算          
            if(hasLCRKM)
            {
                // When fractions apply, the divisor depends on scale: at most 1000 divides by
                // 1000, otherwise by 100. Example: lower-left X of -12 with a fraction field of
                // 250 becomes -11.75 at scale 500 and -9.5 at scale 2500.
                if(pData.lngScale <= 1000)
                {
                    leftBottomXKM = leftBottomXKM + (dblLeft / 1000);
                    leftBottomYKM = leftBottomYKM + (dblBottom / 1000);
                    rightTopXKM = rightTopXKM + (dblRight / 1000);
                    rightTopYKM = rightTopYKM + (dblTop / 1000);

                    leftUpXKM = leftUpXKM + (plsUx / 1000);
                    leftUpYKM = leftUpYKM + (plsUy / 1000);
                    rightBottomXKM = rightBottomXKM + (plsRx / 1000);
                    rightBottomYKM = rightBottomYKM + (plsRy / 1000);
                }
                else
                {
                    leftBottomXKM = leftBottomXKM + (dblLeft / 100);
                    leftBottomYKM = leftBottomYKM + (dblBottom / 100);
                    rightTopXKM = rightTopXKM + (dblRight / 100);
                    rightTopYKM = rightTopYKM + (dblTop / 100);

                    leftUpXKM = leftUpXKM + (plsUx / 100);
                    leftUpYKM = leftUpYKM + (plsUy / 100);
                    rightBottomXKM = rightBottomXKM + (plsRx / 100);
                    rightBottomYKM = rightBottomYKM + (plsRy / 100);
                }
            }
            

            // 図郭位置
            pData.pPnt.dblX = leftBottomXKM;
            // The lower-left corner becomes m_M.pPnt, the origin that ReadDM_E, ReadFig and the G
            // and T parsers add their scaled offsets to.
            pData.pPnt.dblY = leftBottomYKM;

            // 四隅を登録
            pData.pPoly.AddPnt(leftBottomXKM, leftBottomYKM);
            // Vertices go lower-left, lower-right, upper-right, upper-left and lower-left again,
            // five points that close the ring.
            pData.pPoly.AddPnt(rightBottomXKM, rightBottomYKM);

            pData.pPoly.AddPnt(rightTopXKM, rightTopYKM);
            pData.pPoly.AddPnt(leftUpXKM, leftUpYKM);
            pData.pPoly.AddPnt(leftBottomXKM, leftBottomYKM);

            return blSucceeded;
        }
        catch (Exception)
        {
            throw;
        }
    }

    /// <summary>
    /// Converts str to T and applies the optional rule fnc. With nullable true an empty string
    /// returns true and leaves outval at default. A failed conversion leaves default; a failed rule
    /// keeps the converted value. Severity picks the reaction: Error logs and throws, Warning adds
    /// a GP warning and a log warning, anything else a GP message and an information entry; the
    /// method then returns false.
    /// </summary>
    private bool parseVal<T>(string str, out T outval, string fldname, EventLogEntryType evtype = EventLogEntryType.Information, bool nullable = true, Func<T, bool> fnc = null)
    {
        //戻り値初期化
        outval = default(T);

        // null許容フィールドで入力文字列が空の場合
        if (nullable && string.IsNullOrEmpty(str)){ return true; }

        // 変換できない　または　指定条件に合わない場合
        if (!TryParse<T>(str, ref outval) || (null != fnc && !fnc(outval)))
        { 
            string msg = "[" + fldname + "] が不適切です:" + str;

            switch(evtype)
            {
                case EventLogEntryType.Error:
                    if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Error);
                    throw new Exception(msg);
                case EventLogEntryType.Warning:
                    if (null != Importer.GPMessages) Importer.GPMessages.AddWarning(msg);
                    if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Warning);
                    break;
                default:
                    if (null != Importer.GPMessages) Importer.GPMessages.AddMessage(msg);
                    if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Information);
                    break;
            }
            return false;
        }
        return true;
    }
    /// <summary>
    /// Uses the TypeDescriptor converter for T; any exception during conversion becomes false and
    /// leaves outval as the caller set it, so "abc" for double returns false.
    /// </summary>
    private bool TryParse<T>(string str, ref T outval)
    {
        try
        {
            var converter = System.ComponentModel.TypeDescriptor.GetConverter(typeof(T));
            if (null == converter) return false;

            outval = (T)converter.ConvertFromString(str);
            return true;
        }
        catch
        {
            return false;
        }
    }

    /// <summary>
    /// Fails when the string holds any character outside ASCII letters and digits; an empty string
    /// passes because the pattern needs one character to match. warning chooses a GP warning over a
    /// plain message; nothing is thrown.
    /// </summary>
    private bool chkAlphaNumeric(string str, string fldname, bool warning = false)
    {
        if (System.Text.RegularExpressions.Regex.IsMatch(str, @"[^a-zA-Z0-9]"))
        {
            string msg = "[" + fldname + "] に英数字以外が含まれています:" + str;
            if(warning)
            {
                if (null != Importer.GPMessages) Importer.GPMessages.AddWarning(msg);
                if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Warning);
            }
            else
            {
                if (null != Importer.GPMessages) Importer.GPMessages.AddMessage(msg);
                if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Information);
            }
            return false;
        }
        return true;
    }

    /// <summary>
    /// Checks a four-character year-month; empty passes. The first two characters are read as years
    /// after 2000 and must be 0 or more without passing the current year; the next two must convert
    /// to 0 through 12. Either failure only adds an information message and returns false.
    /// </summary>
    private bool chkNengetu(string nengetu, string fldname)
    {

        if (string.IsNullOrEmpty(nengetu)) return true;

        //年チェック
        string year = oString.SubStringB(nengetu, 0, 2);
        Int16 yearNum = 0;
        // A non-numeric year, for example a blank-padded value, fails TryParse and gets the year
        // message without the month being checked.
        if (Int16.TryParse(year, out yearNum) && (2000 + yearNum <= DateTime.Now.Year && yearNum >= 0))
        {
            //月チェック
            string month = oString.SubStringB(nengetu, 2, 2);
            Int16 monthNum = 0;
            if (Int16.TryParse(month, out monthNum) && (monthNum <= 12 && monthNum >= 0))
            {
                return true;
            }
            else
            {
                string msg = "[" + fldname + "] の月が不適切です:" + nengetu;
                if (null != Importer.GPMessages) Importer.GPMessages.AddMessage(msg);
                if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Information);
                return false;
            }
        }
        else
        {
            string msg = "[" + fldname + "] の年が不適切です:" + nengetu;
            if (null != Importer.GPMessages) Importer.GPMessages.AddMessage(msg);
            if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Information);
            return false;
        }
    }

    /// <summary>
    /// Fills the common header through ReadDM_E first. A record count of 0 means no coordinate
    /// lines follow, so nothing more is read; otherwise shtDataCnt points go into pPoly in the
    /// layout chosen by the data kind.
    /// </summary>
    private bool ReadData(ref clsDM_E1 pData)
    {
        //  E1 記録

        try
        {
            // tmpE refers to the same object as pData through the common element type, so the
            // header values the shared parser writes are read back from pData on the next lines.
            clsDM_E tmpE = pData;
            if (!ReadDM_E(ref tmpE)) return false;

            if (pData.lngRecCnt == 0) return true;

            if (!ReadFig(pData.shtDataKbn, pData.shtDataCnt, ref pData.pPoly)) return false;
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Same flow as the E1 reader, writing into the E2 holder.
    /// </summary>
    private bool ReadData(ref clsDM_E2 pData)
    {
        //  E2 記録

        try
        {
            clsDM_E tmpE = pData;
            if (!ReadDM_E(ref tmpE)) return false;

            if (pData.lngRecCnt == 0) return true;

            if (!ReadFig(pData.shtDataKbn, pData.shtDataCnt, ref pData.pPoly)) return false;
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    private bool ReadData(ref clsDM_E3 pData)
    {
        //  E3 記録

        try
        {
            clsDM_E tmpE = pData;
            if (!ReadDM_E(ref tmpE)) return false;

            if (pData.lngRecCnt == 0) return true;

            if (!ReadFig(pData.shtDataKbn, pData.shtDataCnt, ref pData.pPoly)) return false;
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    private bool ReadData(ref clsDM_E4 pData)
    {
        //  E4 記録

        try
        {
            clsDM_E tmpE = pData;
            if (!ReadDM_E(ref tmpE)) return false;

            if (pData.lngRecCnt == 0) return true;

            if (!ReadFig(pData.shtDataKbn, pData.shtDataCnt, ref pData.pPoly)) return false;
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Reads exactly one point whatever shtDataCnt says, into a throwaway polygon, and copies its
    /// X, Y and Z over the point that ReadDM_E took from the header.
    /// </summary>
    private bool ReadData(ref clsDM_E5 pData)
    {
        //  E5 記録

        try
        {
            clsDM_E tmpE = pData;
            if (!ReadDM_E(ref tmpE)) return false;

            if (pData.lngRecCnt == 0) return true;

            clsDMPoly pPoly = new clsDMPoly();
         
            // A data kind other than 2 or 3 makes ReadFig return false without reading, and
            // ReadData returns -1.
            if (!ReadFig(pData.shtDataKbn, 1, ref pPoly)) return false;

            pData.pPnt.dblX = pPoly.GetX(0);
            pData.pPnt.dblY = pPoly.GetY(0);
            pData.pPnt.dblZ = pPoly.GetZ(0);
            
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Fills both pPoly with all points and, through ReadDM_E, pPnt with the header position;
    /// GetPoint exposes only the latter for E6.
    /// </summary>
    private bool ReadData(ref clsDM_E6 pData)
    {
        //  E6 記録

        try
        {
            clsDM_E tmpE = pData;
            if (!ReadDM_E(ref tmpE)) return false;

            if (pData.lngRecCnt == 0) return true;

            if (!ReadFig(pData.shtDataKbn, pData.shtDataCnt, ref pData.pPoly)) return false;

        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Reads the annotation line after the header: direction at 0, angle 1-7, size 8-12, spacing
    /// 13-17, line size 18-19, and text from position 20 to the end of the line.
    /// </summary>
    private bool ReadData(ref clsDM_E7 pData)
    {
        //  E7 記録

        try
        {
            clsDM_E tmpE = pData;
            if (!ReadDM_E(ref tmpE)) return false;

            if (pData.lngRecCnt == 0) return true;

            if (!ReadLine(false)) return false;

            Int32 lngPos = 0;
            Int32 lngLen = 1;
            pData.shtDirection = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 7;
            pData.dblAngle = oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 5;
            // Size and spacing are stored divided by 10, so a field of 25 becomes 2.5.
            pData.dblSize = oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()) / 10;

            lngPos = lngPos + lngLen;
            lngLen = 5;
            pData.dblSpace = oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()) / 10;

            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.LINESIZE = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 64;
            // The text takes the rest of the line, trimmed, rather than a fixed-width slice.
            pData.strText = m_strLine.Substring(lngPos).Trim();

            // 文字列を結合
            for (Int64 i = 1; i < pData.lngRecCnt; i++)
            {
               // Runs lngRecCnt - 1 times; continuation lines are appended untrimmed, so a record
               // count of 3 joins the first line's text with two more whole lines.
               if (!ReadLine(false)) return false;
               pData.strText = pData.strText + m_strLine;
            }

            //注記文字列コードがJISの場合、変換する
            if (m_strInLang == "JIS" && tmpE.shtAntKbn == 1)
            {
                // Converted once on the joined text, and only when InLang is JIS and the header's
                // annotation field is 1.
                pData.strText = oString.J2UC(pData.strText);
            }
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    private bool ReadData(ref clsDM_E8 pData)
    {
        //  E8 記録

        try
        {
            clsDM_E tmpE = pData;
            if (!ReadDM_E(ref tmpE)) return false;

            if (pData.lngRecCnt == 0) return true;

            String Fmt = pData.strAtbFmt.Trim();

            //属性フォーマットからタイプと桁数の配列取得
            String st1 = null;
            for (Int32 i = 0; i < Fmt.Length; i++)
            {
                st1 = Fmt.Substring(i, 1);
                if (st1 == "A" || st1 == "I")
                {
                    pData.lstFmtStr.Add(st1);
                }
                else
                {
                    pData.lstFmtStr[pData.lstFmtStr.Count - 1] += st1;
                }
            }

            // レコードデータから属性部分取得
            String st2 = null;
            // st2 starts null; string concatenation treats null as empty, so the first line is
            // taken as it is.
            for (Int32 i = 0; i < pData.shtDataCnt; i++)
            {
                if (!ReadLine(false)) return false;
                st2 += m_strLine.Substring(0);
            }

            // フォーマットに従って属性データ取得
            double tmp;
            Int32 pos = 0;
            // The width is the text after the type letter, converted with ToSht; pos accumulates
            // the widths.
            for (Int32 i = 0; i < pData.lstFmtStr.Count; i++)
            {
                tmp = oString.ToSht(pData.lstFmtStr[i].Substring(1));
                pData.lstDatStr.Add(oString.SubStringB(st2, pos, (Int32)tmp));

                pos = pos + (Int32)tmp;
            }
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Parses a grid header, then its height values. Layer, code, area and information code replace
    /// the holder's values only when positive. Byte layout: level 16, grid counts X and Y at 18 and
    /// 22, data count 26, spacings 30 and 37, first point 44 and 51, dates 58, 62 and 66.
    /// </summary>
    private bool ReadData(ref clsDM_G pData)
    {
        //  G 記録

        try
        {
            clsDMHead pHead = pData;
            pHead = m_HL;

            Int16 tmp;
            string str;
            Int32 lngPos = 0;
            Int32 lngLen = 2;

            pData.strRecType = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();

            lngPos = lngPos + lngLen;
            lngLen = 2;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            // A blank or zero field keeps whatever the holder already had for that value.
            if (tmp > 0) pData.LAYER = tmp;

            lngPos = lngPos + lngLen;
            lngLen = 2;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            if (tmp > 0) pData.CODE = tmp;

            lngPos = lngPos + lngLen;
            lngLen = 2;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            if (tmp > 0) pData.shtAreaCd = tmp;

            lngPos = lngPos + lngLen;
            lngLen = 4;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            if (tmp > 0) pData.shtInfoCd = tmp;

            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.lngElmNo = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.shtLvl = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            // 格子点数- 横
            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.lngCntX = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            
            // 格子点数- 縦
            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.lngCntY = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            // データ数
            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.lngRecCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            
            // 格子間格 - 横
            lngPos = lngPos + lngLen;
            lngLen = 7;
            // Spacings are stored as read, without ToM, unlike the first point below.
            pData.dblCellX = oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            
            // 格子間格 - 縦
            lngPos = lngPos + lngLen;
            lngLen = 7;
            pData.dblCellY = oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            
            // 第一格子点座標 - 横
            lngPos = lngPos + lngLen;
            lngLen = 7;
            // The first grid point is an offset from the M origin scaled by ToM, which is why M
            // must be parsed first.
            pData.pPnt.dblX = m_M.pPnt.dblX + ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()));   //座標変換　重要*
            
            // 第一格子点座標 - 縦
            lngPos = lngPos + lngLen;
            lngLen = 7;
            pData.pPnt.dblY = m_M.pPnt.dblY + ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim())); //*

            // 日付-登録
            lngPos = lngPos + lngLen;
            lngLen = 4;
            str = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            if (str.Length > 0) pData.strInsYYMM = str;
            
            // 日付-更新
            lngPos = lngPos + lngLen;
            lngLen = 4;
            str = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            if (str.Length > 0) pData.strUpdYYMM = str;
            
            // 日付-削除
            lngPos = lngPos + lngLen;
            lngLen = 4;
            str = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            if (str.Length > 0) pData.strDelYYMM = str;


            lngPos = 0;
            lngLen = 7;
            // The array is lngCntX by lngCntY; values are read twelve per line, 7 bytes each, with
            // the X index varying fastest. Heights are stored as read, without ToM.
            pData.aryZ = new double[pData.lngCntX, pData.lngCntY];
            for (int i = 0; i < pData.aryZ.Length; i++)
            {
                // Every twelfth value starts a new line and resets the byte position to 0.
                if (i % 12 == 0)
                {
                    lngPos = 0;
                    if (!ReadLine(false)) return false;
                }

                // Example: with lngCntX 3 and lngCntY 2 there are six values on one line, and i =
                // 4 lands in aryZ[1, 1] because 4 % 3 is 1 and 4 / 3 is 1.
                pData.aryZ[i % pData.lngCntX, (int)(i / pData.lngCntX)] = oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
                lngPos = lngPos + lngLen;
            }
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Parses a TIN header, then its triangles. Byte layout: level 16, figure kind 18, triangle
    /// count 20, record count 26, dates 32, 36 and 40; layer, code, area and information code
    /// replace the holder's values only when positive.
    /// </summary>
    private bool ReadData(ref clsDM_T pData)
    {
        //  T 記録

        try
        {
            clsDMHead pHead = pData;
            pHead = m_HL;

            Int16 tmp;
            string str = "";
            Int32 lngPos = 0;
            Int32 lngLen = 2;

            pData.strRecType = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();

            lngPos = lngPos + lngLen;
            lngLen = 2;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            if (tmp > 0) pData.LAYER = tmp;

            lngPos = lngPos + lngLen;
            lngLen = 2;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            if (tmp > 0) pData.CODE = tmp;

            lngPos = lngPos + lngLen;
            lngLen = 2;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            if (tmp > 0) pData.shtAreaCd = tmp;

            lngPos = lngPos + lngLen;
            lngLen = 4;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            if (tmp > 0) pData.shtInfoCd = tmp;

            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.lngElmNo = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.shtLvl = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.shtFigKbn = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            // 三角形数
            lngPos = lngPos + lngLen;
            lngLen = 6;
            pData.lngTinCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            
            // レコード数
            lngPos = lngPos + lngLen;
            lngLen = 6;
            pData.lngRecCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            
            // 日付-登録
            lngPos = lngPos + lngLen;
            lngLen = 4;
            str = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            if (str.Length > 0) pData.strInsYYMM = str;
            
            // 日付-更新
            lngPos = lngPos + lngLen;
            lngLen = 4;
            str = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            if (str.Length > 0) pData.strUpdYYMM = str;
            
            // 日付-削除
            lngPos = lngPos + lngLen;
            lngLen = 4;
            str = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            if (str.Length > 0) pData.strDelYYMM = str;

            int k = 0;
            double X;
            double Y;
            double Z;
            clsDMPoly tin = new clsDMPoly();
            // Reads lngTinCnt * 3 vertices, four per line as 21-byte X, Y, Z groups; X and Y are
            // offsets from the M origin, and Z is scaled by ToM too.
            for (int i = 0; i < pData.lngTinCnt*3; i++)
            {
                if (i % 3 == 0)
                {
                    tin = new clsDMPoly();
                }
                // Lines hold four vertices and triangles three, so a triangle can span two lines:
                // two triangles need six vertices, four on the first line and two on the second.
                if (i % 4 == 0)
                {
                    k = 0;
                    if (!ReadLine(false)) return false;
                }

                lngLen = 7;
                lngPos = lngLen * k * 3;
                X = m_M.pPnt.dblX + ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim())); 
                lngPos = lngPos + lngLen;
                Y = m_M.pPnt.dblY + ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()));
                lngPos = lngPos + lngLen;
                Z = ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()));
                tin.AddPnt(X, Y, Z);
                // A triangle is added once its third vertex arrives; the next multiple of three
                // starts a new polygon, so each triangle is added once.
                if (tin.PCnt >= 3)
                {
                    pData.lstPoly.Add(tin);
                }
                k++;
            }
            
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Parses an H record; every field is stored as read, unlike element records where only
    /// positive values override. Layout: level 16, ten 5-byte counts from 18 to 63, a 1-byte count
    /// at 68, dates at 69, 73 and 77, and the evaluation field at 81. Returns false if the line is
    /// not an H record.
    /// </summary>
    private bool ReadHead(ref clsDMHead pData)
    {
        //  汎用属性 記録

        try
        {
            if (ReadDataType() != "H") return false;

            Int32 lngPos = 0;
            Int32 lngLen = 2;
            pData.strRecType = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();

            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.LAYER = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.CODE = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.shtAreaCd = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.shtInfoCd = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.lngElmNo = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            
            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.shtLvl = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 5;
            pData.lngElmCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            
            lngPos = lngPos + lngLen;
            lngLen = 5;
            pData.lngGrpCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            
            lngPos = lngPos + lngLen;
            lngLen = 5;
            pData.lngPgnCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 5;
            pData.lngPlnCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 5;
            pData.lngCrcCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 5;
            pData.lngArcCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 5;
            pData.lngPntCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 5;
            pData.lngDrnCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 5;
            pData.lngAntCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            lngPos = lngPos + lngLen;
            lngLen = 5;
            pData.lngAtbCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            
            lngPos = lngPos + lngLen;
            lngLen = 1;
            pData.shtGrTnCnt = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            
            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.strInsYYMM = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            
            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.strUpdYYMM = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            
            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.strDelYYMM = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();

            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.shtEvalKbn = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Fills the common element header from the current line. The level-1 header goes through Save
    /// first, and for level 3 the group header through Merge, so inherited values are in place
    /// before the line's own positive layer, code, area and information code override them.
    /// Position is an offset from the M origin scaled by ToM.
    /// </summary>
    private bool ReadDM_E(ref clsDM_E pData)
    {
        //  要素記録

        try
        {
            #region ヘッダの階層関係チェック
            //set pData.HL.XXXXXを行う
            pData.Save(m_HL);

            Int16 tmpInt2 = oString.ToSht(m_strLine.Substring(16, 2).Trim());
            // The level is read from bytes 16-17 before the rest of the line, because it decides
            // whether the group header is merged.
            if (tmpInt2 == 3)
            {
                // A missing group header only warns; the element keeps the values from the level-1
                // header and the line.
                if (m_HG == null || string.IsNullOrEmpty(m_HG.strRecType))
                {
                    //G記録が存在しない場合
                    string msg = "[階層レベル]=3 の要素に対応する要素グループ ヘッダーが存在しません:" + m_strLine;
                    if (null != Importer.GPMessages) Importer.GPMessages.AddWarning(msg);
                    if (null != Importer.Logger && null != Importer.Logger.appTrace) Importer.Logger.WriteLog(msg, System.Diagnostics.TraceEventType.Warning);
                }
                else
                {
                    //上位のデータをコピーする
                    pData.Merge(m_HG);
                }
            }
            #endregion

            #region 要素記録の中身のパース
            //  DATA TYPE  RECORD ID
            Int32 lngPos = 0;
            // Byte layout: type 0, layer 2, code 4, area 6, information 8, element number 12,
            // level 16, figure kind 18, data kind 20, shtPrcKbn 21, shtAntKbn 23, shtInvKbn 24,
            // LFLAG 26, data count 27, record count 31, X 35, Y 42, value 49, shtAtbKbn 56,
            // attribute format 58, dates 65, 69 and 73.
            Int32 lngLen = 2;
            pData.strRecType = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();

            //  LAYER 
            Int16 tmp;
            lngPos = lngPos + lngLen;
            lngLen = 2;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            if (tmp > 0) pData.LAYER = tmp;

            //  CODE 
            lngPos = lngPos + lngLen;
            lngLen = 2;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            if (tmp > 0) pData.CODE = tmp;

            //  AREA CODE 
            lngPos = lngPos + lngLen;
            lngLen = 2;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            if (tmp > 0) pData.shtAreaCd = tmp;

            //  情報コード 
            lngPos = lngPos + lngLen;
            lngLen = 4;
            tmp = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            if (tmp > 0) pData.shtInfoCd = tmp;

            //  要素番号 
            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.lngElmNo = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            //  階層レベル 
            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.shtLvl = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            //  FIG KIND 
            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.shtFigKbn = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            //  データ種類 
            lngPos = lngPos + lngLen;
            lngLen = 1;
            pData.shtDataKbn = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            //  加工 
            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.shtPrcKbn = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            //  注記有無 
            lngPos = lngPos + lngLen;
            lngLen = 1;
            pData.shtAntKbn = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            //  線種 
            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.shtInvKbn = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            //   Lフラグ≠3,4で0,1,2
            lngPos = lngPos + lngLen;
            lngLen = 1;
            pData.LFLAG = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            //  データ数 
            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.shtDataCnt = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            //  レコード数 
            lngPos = lngPos + lngLen;
            lngLen = 4;
            pData.lngRecCnt = oString.ToLng(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            // 座標値 -1 Ｘ
            lngPos = lngPos + lngLen;
            lngLen = 7;
            // Example: with M origin X of 100 and unit 1, a raw field of 2500 gives 100 + 2.5 =
            // 102.5.
            pData.pPnt.dblX = m_M.pPnt.dblX + ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()));

            // 座標値 -1 Ｙ
            lngPos = lngPos + lngLen;
            lngLen = 7;
            pData.pPnt.dblY = m_M.pPnt.dblY + ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()));

            // 標高
            lngPos = lngPos + lngLen;
            lngLen = 7;
            pData.strValue = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            // The 7-byte value is always kept as text; only for layers 71 and 73 is it also
            // converted into ELEV.
            if (pData.LAYER == 71 || pData.LAYER == 73)
            {
                pData.ELEV = oString.ToDbl(pData.strValue);
            }

            //  属性管理定義 
            lngPos = lngPos + lngLen;
            lngLen = 2;
            pData.shtAtbKbn = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());

            //  属性フォーマット 
            lngPos = lngPos + lngLen;
            lngLen = 7;
            pData.strAtbFmt = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();

            // 日付-登録
            lngPos = lngPos + lngLen;
            lngLen = 4;
            string tmpStr = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            if (tmpStr.Length > 0) pData.strInsYYMM = tmpStr;

            // 日付-更新
            lngPos = lngPos + lngLen;
            lngLen = 4;
            tmpStr = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            if (tmpStr.Length > 0) pData.strUpdYYMM = tmpStr;

            // 日付-削除
            lngPos = lngPos + lngLen;
            lngLen = 4;
            tmpStr = oString.SubStringB(m_strLine, lngPos, lngLen).Trim();
            if (tmpStr.Length > 0) pData.strDelYYMM = tmpStr;

            // Six bytes after the delete date are skipped, so the sequence digit sits at byte 83.
            lngPos = lngPos + lngLen + 6;
            lngLen = 1;
            Int16 sequence = oString.ToSht(oString.SubStringB(m_strLine, lngPos, lngLen).Trim());
            // Example: element number 12 in sequence 3 becomes 12 + 2 * 10000 = 20012; sequence 0
            // or 1 leaves the number unchanged.
            if (sequence > 1)
            {
                //要素記録番号は重複する可能性があるため、要素番号 + (10000 * Sequence#)を一意となる通し番号で管理している
                pData.lngElmNo = pData.lngElmNo + ((sequence - 1) * 10000);
            }
            #endregion

        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Reads shtDataCnt points after the header: kind 2 as X, Y pairs, six per line; kind 3 as X,
    /// Y, Z triples, four per line. Both use 7-byte fields, so a full line is 84 bytes. X and Y are
    /// offsets from the M origin; Z is only scaled. Any other kind returns false before reading.
    /// </summary>
    private bool ReadFig(Int16 shtDataKbn, Int16 shtDataCnt, ref clsDMPoly pPoly)
    {
        //図形部

        double dblX = 0;
        double dblY = 0;
        double dblZ = 0;
        int k = 0;

        Int32 lngPos = 0;
        Int32 lngLen = 7;

        try
        {
            // Example for kind 2: eight points read two lines, using pair slots 0 to 5 on the
            // first and 0 to 1 on the second.
            if (shtDataKbn == 2)
            {
                for (int i = 0; i < shtDataCnt; i++)
                {
                    if (i % 6 == 0)
                    {
                        k = 0;
                        if (!ReadLine(false)) return false;
                    }

                    // k is the slot within the current line, so a pair starts at 14 * k bytes.
                    lngPos = lngLen * k * 2;

                    dblX = m_M.pPnt.dblX + ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()));
                    lngPos = lngPos + lngLen;
                    dblY = m_M.pPnt.dblY + ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()));

                    pPoly.AddPnt(dblX, dblY);

                    k++;
                }
            }
            else if (shtDataKbn == 3)
            {
                for (int i = 0; i < shtDataCnt; i++)
                {
                    if (i % 4 == 0)
                    {
                        k = 0;
                        if (!ReadLine(false)) return false;
                    }

                    // A triple starts at 21 * k bytes.
                    lngPos = lngLen * k * 3;

                    dblX = m_M.pPnt.dblX + ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()));
                    lngPos = lngPos + lngLen;
                    dblY = m_M.pPnt.dblY + ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()));
                    lngPos = lngPos + lngLen;
                    dblZ = ToM(oString.ToDbl(oString.SubStringB(m_strLine, lngPos, lngLen).Trim()));

                    pPoly.AddPnt(dblX, dblY, dblZ);

                    k++;
                }
            }
            else
            {
                return false;
            }
        }
        catch (Exception)
        {
            throw;
        }
        return true;
    }

    /// <summary>
    /// Divides a raw coordinate by 1000 when the M unit is 1 and by 100 when it is 10; any other
    /// unit, including 999, leaves it unchanged. Example: raw 12345 becomes 12.345 with unit 1 and
    /// 123.45 with unit 10.
    /// </summary>
    public double ToM(double dblVal)
    {
        // 座標単位変換
        if (m_M.shtUnit == 1)
        {
            dblVal = dblVal / 1000;
        }
        else if (m_M.shtUnit == 10)
        {
            dblVal = dblVal / 100;
        }
        return dblVal;
    }

}
