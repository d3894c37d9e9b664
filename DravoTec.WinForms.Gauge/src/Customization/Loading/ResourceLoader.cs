/*
 * Turns a Resource into an object in memory: a digital character mapping, a color palette, a list
 * of palette target mappings, or a vector image. Every loader checks the resource type, asks the
 * resource for a stream and its serialization type, and parses the stream. When no stream comes
 * back, it returns an empty or null result instead of failing. The palette loaders share a line
 * reader that strips ';' comments and blank lines and passes each remaining line to the subclass.
 * TRACE is defined so the Trace.WriteLine reports stay compiled in.
 */
#define TRACE
using System;
using System.Collections;
using System.IO;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml;
using System.Drawing;
using System.Diagnostics;
using DravoTec.WinForms.Gauge.VectorialEngine;
using DravoTec.WinForms.Gauge.VectorialEngine.Serialization;
using SysaVo.WinForms.Internal;

namespace DravoTec.WinForms.Gauge.Customization.Loading
{
  /// <summary>
  /// Base class for the loaders; the one-argument Load passes false as the noResolveException flag,
  /// which is forwarded to Resource.GetStream.
  /// </summary>
  internal abstract class ResourceLoader
  {
    #region Methods (3) 
    // Public Methods (2) 

    public abstract object Load(Resource resource , bool noResolveException);
    public object Load(Resource resource)
    {
      return Load(resource, false);
    }

    #endregion Methods 
  }

  internal class DigitaMappingLoader : ResourceLoader
  {
    #region Fields (1) 
    /// <summary>
    /// Header keyword; the number after it sets how many segment flags every character line must
    /// have.
    /// </summary>
    private static readonly string s_definitionTag = "DefinitionLength";
    #endregion Fields 

    #region Methods (1) 
    // Public Methods (1) 

    public override object Load(Resource resource , bool noException)
    {
      if (resource.ResourceType != ResourceType.DigitalMapping)
      {
        throw new ArgumentException("The type of the resource cannot be loaded." , "resource");
      }
      Hashtable dm = new Hashtable();
      ArrayList tempList = new ArrayList();

      // Stays -1 until the header is read, so lines before the header are ignored. The result
      // carries -1 when there is no header or no stream.
      int count = -1 ;
      ResourceSerializationType resSerType;
      using (Stream stream = resource.GetStream(out resSerType , noException))
      {
        if (stream != null)
        {
          if (resSerType != ResourceSerializationType.None)
          {
            throw new System.NotImplementedException("Not Supported.");
          }
          // Unlike the palette loaders, this reader decodes with the resource's own Encoding.
          using (StreamReader reader = new StreamReader(stream , resource.Encoding))
          {
            while (true)
            {
              string line = reader.ReadLine();
              if (line == null) //last read
                break;
              line = line.Trim();
              if (line == System.String.Empty)
                continue;

              // Only the first header counts; once count is set, a later header line is handled as
              // a character line. A count that is not an integer makes int.Parse throw out of
              // Load, because this branch is outside the try.
              if (line.StartsWith(s_definitionTag) && count < 0)
              {
                string strCount = line.Substring(s_definitionTag.Length).Trim();
                count = int.Parse(strCount) ;
              }
              else if (count >= 0)
              {
                tempList.Clear();
                try
                {
                  // The last '{' splits the character label from its flags. Example with count 7:
                  // "8 {1,1,1,1,1,1,1}" maps '8' to seven true values, and a line with nothing
                  // before the brace maps the space character.
                  int openBracketIndex = line.LastIndexOf("{");
                  if (openBracketIndex < 0) //A character without digital mapping, par example "-"
                    continue; //Avoid an exception
                  string strChar = line.Substring(0, openBracketIndex).Trim();
                  char character ;
                  if (strChar == System.String.Empty)
                  {
                    character = ' ';
                  }
                  else
                  {
                    try
                    {
                      // char.Parse accepts exactly one character, so a multi-character label is
                      // reported and its line is dropped.
                      character = char.Parse(strChar);
                    }
                    catch
                    {
                      Debug.WriteLine("Error when parsing the following line, char: \"{0}\", line: {1}", strChar, line);
                      continue;
                    }
                  }

                  string mappingLine = line.Substring(openBracketIndex);
                  // Every character other than '1' and '0' is ignored, so braces, commas and
                  // spaces between the flags do not matter.
                  foreach (char c in mappingLine)
                  {
                    if (c == '1')
                      tempList.Add(true);
                    else if (c == '0')
                      tempList.Add(false);
                  }

                  // A line whose flag count differs from the header count is dropped without a
                  // report.
                  if (count != tempList.Count)
                    continue;

                  // A repeated character overwrites its earlier entry.
                  dm[character] = (bool[])tempList.ToArray(typeof(bool));
                }
                catch (Exception e)
                {
                  Trace.WriteLine(String.Format("Error when parsing line: {0}. Exception: {1}" , line , e.Message));
                }
              }
            }
          }
        }
      }
      return new DigitalMapping(dm, count);
    }
    #endregion Methods 
  }

  internal abstract class PaletteLoader : ResourceLoader
  {
    #region Methods (3) 
    // Public Methods (1) 

    public override object Load(Resource resource , bool noResolveException)
    {
      // Template method: the subclass supplies the result object, the accepted resource type and
      // the parsing of a single line.
      if (CompatibleResourceType != resource.ResourceType)
      {
        throw new ArgumentException("The type of the resource cannot be loaded." , "resource");
      }

      object newResource = CreateNewResource();

      ResourceSerializationType resSerType;
      using (Stream stream = resource.GetStream(out resSerType , noResolveException))
      {
        if (stream != null)
        {
          if (resSerType != ResourceSerializationType.None)
          {
            throw new System.NotImplementedException("SerializationType");
          }
          // No encoding is passed, so StreamReader detects a byte order mark and otherwise reads
          // UTF-8; the resource's Encoding is not consulted here.
          using (StreamReader reader = new StreamReader(stream))
          {            
            while (true)
            {
              string line = reader.ReadLine();
              if (line == null)
                break;
              // Everything from the first ';' onward is a comment. The rest is passed on
              // untrimmed, so leading spaces reach ProcessLine.
              int comment = line.IndexOf(';');
              if (comment >= 0)
                line = line.Substring(0 , comment);

              // An empty line or a line of only whitespace is skipped.
              if (line.Trim() == System.String.Empty)
                continue;

              ProcessLine(line, newResource);
            }

          }
        }
      }

      return newResource;
    }
    // Protected Methods (3) 

    protected abstract object CreateNewResource();
    protected abstract void ProcessLine(string line , object newResource);

    protected abstract ResourceType CompatibleResourceType
    {
      get;
    }
    #endregion Methods 
  }

  internal sealed class PaletteColorLoader : PaletteLoader
  {
    #region Methods (3) 
    // Public Methods (2) 

    protected override object CreateNewResource()
    {
      return new PaletteColorCollection();
    }
    protected override ResourceType CompatibleResourceType
    {
      get
      {
        return ResourceType.PaletteColor;
      }
    }


    protected override void ProcessLine(string line , object newResource)
    {
      PaletteColorCollection pcc = (PaletteColorCollection)newResource;

      // The prefix test is case sensitive and does not skip leading spaces, while the pattern
      // itself ignores case. Every other line goes to ColorConverter.
      if (line.StartsWith("RGB"))
      {
        Regex regexp = new Regex(@"RGB\s*\(\s*(\d{1,3})\s*,\s*(\d{1,3})\s*,\s*(\d{1,3})\s*\)" , RegexOptions.IgnoreCase | RegexOptions.Singleline);
        Match result = regexp.Match(line);
        if (result.Success)
        {
          // Each component matches up to three digits, so a value such as 300 passes the pattern
          // but makes Color.FromArgb throw, and that exception leaves Load. "RGB(255, 128, 0)"
          // adds those three values at full alpha.
          Color colorRGB = Color.FromArgb(int.Parse(result.Groups[1].Value) , int.Parse(result.Groups[2].Value) , int.Parse(result.Groups[3].Value));
          pcc.Add(colorRGB);
          return ;
        }
      }
      else
      {
        try
        {
          ColorConverter cc = new ColorConverter();
          // ColorConverter accepts forms such as a known color name or "#RRGGBB". Any failure
          // falls through to the debug message and the line is skipped.
          Color cv = (Color)cc.ConvertFrom(line);
          pcc.Add(cv);
          return;
        }
        catch (Exception)
        {
        }
      }
      //Parsing error
      Debug.WriteLine("Error when parsing \"{0}\" Skipping the line", line) ;
    }
    #endregion Methods 

  }

  internal sealed class PaletteMappingLoader : PaletteLoader
  {
    #region Methods (3) 
    // Public Methods (2) 

    protected override object CreateNewResource()
    {
      return new PaletteMappingCollection();
    }
    protected override ResourceType CompatibleResourceType
    {
      get
      {
        return ResourceType.PaletteMapping;
      }
    }


    protected override void ProcessLine(string line , object newResource)
    {
      PaletteMappingCollection pmc = (PaletteMappingCollection)newResource;
      // The expected form is "Target,Index", and fields after the second are ignored. A missing
      // index or a value that fails to convert is caught, traced and skipped. int.Parse allows
      // spaces around the number, while matching the target text is up to AutoEnum.
      string[] splitted = line.Split(',');
      try
      {
        PaletteMappingTarget target = AutoEnum.ConvertToPaletteMappingTarget(splitted[0]) ;
        int colorIndex = int.Parse(splitted[1]);
        pmc.Add(new PaletteMapping(colorIndex , target)) ;
      }
      catch
      {
        Trace.WriteLine(String.Format("Error when parsing \"{0}\"" , line));
      }
    }
    #endregion Methods 
  }

  internal sealed class VectorialImageLoader : ResourceLoader
  {
    #region Methods (2) 
    // Public Methods (2) 



    public override object Load(Resource resource , bool noResolveException)
    {
      if (ResourceType.Svg  != resource.ResourceType)
      {
        throw new ArgumentException("The type of the resource cannot be loaded." , "resource");
      }
      VectorialImageState vis = null;

      ResourceSerializationType resSerType;
      using (Stream stream = resource.GetStream(out resSerType , noResolveException))
      {
        if (stream != null)
        {
          // None means plain text parsed by VectorialImageState.Load. Xml selects the XML
          // serializer, and any other serialization type selects the binary one.
          if (resSerType == ResourceSerializationType.None)
          {
            using (StreamReader reader = new StreamReader(stream))
            {
              vis = new VectorialImageState();
              vis.Load(reader);
            }
          }
          else
          {
            VectorialImageSerializationType type;

            if (resSerType == ResourceSerializationType.Xml)
              type = VectorialImageSerializationType.Xml;
            else
              type = VectorialImageSerializationType.Binary;

            VectorialImageSerializer serializer = new VectorialImageSerializer(type);
            vis = serializer.Deserialize(stream);
          }
        }
      }
      // Null when the resource returned no stream.
      return vis;
    }
    #endregion Methods 
  }
}
