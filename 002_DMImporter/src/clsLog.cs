/*
 * Wraps a TraceSource that writes timestamped events to text-file listeners. SetLogFile must be
 * called before WriteLog, and Dispose ends the object's use.
 */
using System;
using System.Diagnostics;

/// <summary>
/// ã­ã°æ¸ãè¾¼ã¿ã¯ã©ã¹
/// </summary>
public sealed class clsLog : IDisposable
{
    #region Field

    public TraceSource appTrace = null;

    #endregion

    #region Constructor

    /// <summary>
    /// ã³ã³ã¹ãã©ã¯ã¿
    /// </summary>
    /// <param name="strTrace">ã¢ã»ã³ããªã®ã¿ã¤ãã«</param>
    public clsLog(string strTrace)
    {
        // SourceLevels.All passes every event type through to the listeners.
        appTrace = new TraceSource(strTrace, SourceLevels.All);
    }
    #endregion

    #region Method

    /// <summary>
    /// ×å¦ç
    /// </summary>
    public void Dispose()
    {
        appTrace.Flush();
        appTrace.Close();
        appTrace.Listeners.Clear();
        // After Dispose the field is null, so any later call throws NullReferenceException.
        appTrace = null;
        GC.SuppressFinalize(this);
    }

    /// <summary>
    /// ã­ã°ãã¡ã¤ã«ãè¨­å®
    /// </summary>
    /// <param name="strLogFile">ã­ã°ãã¡ã¤ã«ãã¹</param>
    public void SetLogFile(string strLogFile)
    {
        // Each call adds another listener, so every later message goes to every file added so far.
        TextWriterTraceListener txtListener = new TextWriterTraceListener(strLogFile, "LogFile");
        appTrace.Listeners.Add(txtListener);
    }
    /// <summary>
    /// ã­ã°æ¸ãè¾¼ã¿
    /// <para>SetLogFileã¡ã½ããã§ä¸»åã­ã°ãã¡ã¤ã«ãè¨­å®ãã¦ããå¿è¦ãã</para>
    /// </summary>
    /// <param name="message">ã¡ãã»ã¼ã¸</param>
    /// <param name="type">ãã¬ã¼ã¹ã¤ãã³ãç¨®å¥</param>
    public void WriteLog(string message, TraceEventType type = TraceEventType.Information)
    {
        // Each message gets a local-time prefix and is flushed immediately.
        appTrace.TraceEvent(type, 0, string.Format("{0} : {1}", System.DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss"), message));
        appTrace.Flush();
    }
    #endregion
}
