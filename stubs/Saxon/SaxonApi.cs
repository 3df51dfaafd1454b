// Stand-in for Saxon.Api (the Saxon XSLT processor's .NET API), which is not served.
// It carries the members that 001_BrileTia calls and hands the work on to .NET's
// System.Xml.Xsl.XslCompiledTransform, so stylesheets are XSLT 1.0.
using System;
using System.Collections;
using System.IO;
using System.Xml;
using System.Xml.XPath;
using System.Xml.Xsl;

namespace Saxon.Api
{
    /// <summary>The processor: its name and version, and the factory of compilers.</summary>
    public class Processor
    {
        public string ProductTitle => "Saxon.Api stand-in on System.Xml.Xsl.XslCompiledTransform (XSLT 1.0)";

        public string ProductVersion => typeof(XslCompiledTransform).Assembly.GetName().Version.ToString();

        public XsltCompiler NewXsltCompiler() => new XsltCompiler();
    }

    /// <summary>Compiles a stylesheet; its errors are added as text to ErrorList before Compile throws.</summary>
    public class XsltCompiler
    {
        internal XsltCompiler() { }

        /// <summary>The base of relative xsl:include, xsl:import and document() references.</summary>
        public Uri BaseUri { get; set; }

        public IList ErrorList { get; set; }

        public XsltExecutable Compile(TextReader input)
        {
            var transform = new XslCompiledTransform();
            var settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore };
            try
            {
                // The document is read first: Mono's loader fails on a stylesheet that is not XML
                // without telling why.
                XPathDocument stylesheet;
                using (XmlReader reader = XmlReader.Create(input, settings, BaseUri?.AbsoluteUri ?? ""))
                    stylesheet = new XPathDocument(reader);
                transform.Load(stylesheet, XsltSettings.Default, new XmlUrlResolver());
            }
            catch (Exception ex) when (ex is XsltException || ex is XmlException)
            {
                for (Exception e = ex; e != null; e = e.InnerException)
                    ErrorList?.Add(e.Message);
                throw;
            }
            return new XsltExecutable(transform);
        }
    }

    /// <summary>A compiled stylesheet.</summary>
    public class XsltExecutable
    {
        private readonly XslCompiledTransform m_transform;

        internal XsltExecutable(XslCompiledTransform transform) => m_transform = transform;

        public XsltTransformer Load() => new XsltTransformer(m_transform);
    }

    /// <summary>One run of a compiled stylesheet: the source document in, the result to a serializer.</summary>
    public class XsltTransformer
    {
        private readonly XslCompiledTransform m_transform;
        private Stream m_input;
        private Uri m_baseUri;

        internal XsltTransformer(XslCompiledTransform transform) => m_transform = transform;

        public void SetInputStream(Stream input, Uri baseUri)
        {
            m_input = input;
            m_baseUri = baseUri;
        }

        public void Run(Serializer destination)
        {
            if (m_input == null) throw new InvalidOperationException("No input stream has been set.");
            if (destination?.OutputFile == null) throw new InvalidOperationException("No output file has been set.");
            using (XmlReader reader = XmlReader.Create(m_input, new XmlReaderSettings { DtdProcessing = DtdProcessing.Ignore }, m_baseUri?.AbsoluteUri ?? ""))
            using (XmlWriter writer = XmlWriter.Create(destination.OutputFile, m_transform.OutputSettings))
                m_transform.Transform(reader, null, writer, new XmlUrlResolver());
        }
    }

    /// <summary>Where a transformation result is written.</summary>
    public class Serializer
    {
        internal string OutputFile { get; private set; }

        public void SetOutputFile(string outputFileName) => OutputFile = outputFileName;
    }
}
