/*
 * Looks up translated text for tokens in string tables that are loaded from, and saved to, either
 * .resources files or XML files. ML holds two shared static tables, a base one and an optional
 * override one. Both are filled once by Inicializa and are then read by Valor, which checks the
 * override table first. PegaHandler picks a handler from the file extension, so loading and saving
 * go through the same file-format rule. Each handler wraps its read or write errors in
 * ApplicationException.
 */
using System;
using System.Collections.Specialized;
using System.Xml;
using System.Resources;
using System.IO;

namespace TeldeRex
{
    public class ML
    {
        /// <summary>
        /// Base table, filled from the main file. Because StringDictionary compares keys
        /// case-insensitively, "Sim" and "sim" are the same token.
        /// </summary>
        public static StringDictionary Original = new StringDictionary();
        /// <summary>
        /// Override table, filled only when an extra file exists. Its entries take priority over
        /// Original in Valor.
        /// </summary>
        public static StringDictionary Extra = new StringDictionary();
        /// <summary>
        /// Becomes true once Original has loaded. After that, later Inicializa calls do nothing,
        /// even if they pass different files.
        /// </summary>
        public static bool Inicializado = false;
        public static object ObjSync = new object();

        /// <summary>
        /// The lock and the flag check together make sure that concurrent callers load the files
        /// only once. Any failure, such as a missing main file, is rethrown wrapped in
        /// ApplicationException.
        /// </summary>
        public static void Inicializa(string arquivo, string arquivoExtra = "")
        {
            try
            {
                lock (ObjSync)
                {
                    if (!Inicializado)
                    {
                        IHandlerML handler = PegaHandler(arquivo);
                        Original = handler.Carrega(arquivo);
                        // A blank or missing extra path is skipped without an error, and Extra
                        // keeps its previous contents.
                        if (!string.IsNullOrWhiteSpace(arquivoExtra) && File.Exists(arquivoExtra))
                            Extra = handler.Carrega(arquivoExtra);

                        Inicializado = Original != null;
                    }
                }
            }
            catch (Exception e)
            {
                throw new System.ApplicationException("Problemas na leitura do arquivo language.", e);
            }

        }

        private static IHandlerML PegaHandler(string arquivo)
        {
            IHandlerML handler;

            // The check ignores case, so "pt.RESOURCES" uses the binary handler. Every other name,
            // including ".resx", is treated as XML.
            if (arquivo.ToLower().EndsWith(".resources"))
                handler = new MLBinary();
            else
                handler = new MLXml();

            return handler;
        }

        /// <summary>
        /// Returns null rather than throwing when the token is missing, so that Valor can try the
        /// next table.
        /// </summary>
        static string ValorDicionario(string token, StringDictionary dicionario)
        {
            if (dicionario.ContainsKey(token))
                return dicionario[token];
            else
                return null;
        }

        /// <summary>
        /// Never throws. A null or whitespace token gives "", and an unknown token gives it back in
        /// brackets. For example, token 42 with no entry returns "[42]".
        /// </summary>
        public static string Valor(object token)
        {
            try
            {
                if (string.IsNullOrWhiteSpace(token?.ToString()))
                    return string.Empty;

                // Extra is searched first, so an override file can replace single entries while
                // Original supplies the rest.
                string valor = ValorDicionario(token.ToString(), Extra);
                if (valor == null) valor = ValorDicionario(token.ToString(), Original);

                if (valor == null)
                    return string.Format("[{0}]", token);
                else
                    return valor;

            }
            catch
            {
                return string.Format("[{0}]", token);
            }

        }

        /// <summary>
        /// Loads a file without touching the shared tables, using the same extension rule as
        /// Inicializa.
        /// </summary>
        public static StringDictionary CarregaArquivo(string arquivo)
        {
            return PegaHandler(arquivo).Carrega(arquivo);
        }

        /// <summary>
        /// With a name such as "idioma.txt", this picks the XML handler, which then saves to
        /// "idioma.txt.xml".
        /// </summary>
        public static void SalvaArquivo(string arquivo, StringDictionary dicionario)
        {
            try
            {
                PegaHandler(arquivo).Salva(arquivo, dicionario);
            }
            catch (Exception e)
            {
                throw new System.ApplicationException("Problemas na gravação do arquivo language.", e);
            }

        }

    }

    public class MLBinary : IHandlerML
    {
        public StringDictionary Carrega(string arquivo)
        {
            try
            {
                System.Resources.ResourceReader resources = new System.Resources.ResourceReader(arquivo);
                var it = resources.GetEnumerator();
                StringDictionary dicionario = new StringDictionary();
                while (it.MoveNext())
                {
                    // A value that is not a string is stored through ToString, and a null value is
                    // stored as null. A duplicate key makes Add throw, and that ends the whole
                    // load.
                    dicionario.Add(it.Key.ToString(), it.Value?.ToString());
                }
                resources.Close();
                return dicionario;
            }
            catch (Exception e)
            {
                throw new System.ApplicationException("Problemas na leitura do arquivo de resources.", e);
            }
        }

        public void Salva(string arquivo, StringDictionary dicionario)
        {
            try
            {
                ResourceWriter resources = new System.Resources.ResourceWriter(arquivo);
                foreach (string key in dicionario.Keys)
                    resources.AddResource(key, dicionario[key]);
                resources.Close();
                resources = null;
            }
            catch (Exception e)
            {
                throw new System.ApplicationException("Problemas na gravação do arquivo de resources.", e);
            }
        }
    }

    /// <summary>
    /// Reads and writes a root "language" element whose "item" children hold the text in "token"
    /// and "valor" attributes.
    /// </summary>
    public class MLXml : IHandlerML
    {
        public StringDictionary Carrega(string arquivo)
        {
            try
            {
                XmlDocument xdoc = new XmlDocument();
                // With no resolver, external entities and DTDs referenced by the file are not
                // fetched.
                xdoc.XmlResolver = null;
                var fluxo = new System.IO.FileStream(arquivo, System.IO.FileMode.Open, System.IO.FileAccess.Read);
                xdoc.Load(fluxo);
                // Finds "item" elements at any depth, not only those directly under the root.
                XmlNodeList lista = xdoc.GetElementsByTagName("item");
                StringDictionary dicionario = new StringDictionary();
                foreach (XmlNode node in lista)
                {
                    // If the "token" or "valor" attribute is missing, this throws, and the whole
                    // load fails as ApplicationException.
                    var token = node.Attributes["token"].ChildNodes.Item(0).Value;
                    var valor = node.Attributes["valor"].ChildNodes.Item(0).Value;
                    dicionario.Add(token, valor);
                }
                lista = null;
                fluxo.Close();
                fluxo = null;
                return dicionario;
            }
            catch (Exception e)
            {
                throw new System.ApplicationException("Problemas na leitura do arquivo language.", e);
            }
        }

        public void Salva(string arquivo, StringDictionary dicionario)
        {
            // Adds ".xml" unless the name already ends with it, ignoring case. So "pt" becomes
            // "pt.xml", while "pt.XML" stays as it is.
            if (!(arquivo.Length > 3 && arquivo.ToLower().EndsWith(".xml")))
                arquivo += ".xml";

            try
            {
                System.Xml.XmlDocument xdoc = new System.Xml.XmlDocument();
                var xmldecl = xdoc.CreateXmlDeclaration("1.0", "UTF-8", null);
                // The document is still empty here, so the declaration becomes its first node,
                // ahead of the root appended next.
                xdoc.InsertBefore(xmldecl, xdoc.DocumentElement);
                var node = xdoc.CreateElement("language");
                xdoc.AppendChild(node);
                foreach (System.Collections.DictionaryEntry entrada in dicionario)
                {
                    var item = xdoc.CreateElement("item");
                    var atrib = xdoc.CreateAttribute("token");
                    atrib.Value = entrada.Key.ToString();
                    item.Attributes.Append(atrib);
                    atrib = xdoc.CreateAttribute("valor");
                    atrib.Value = entrada.Value?.ToString();
                    item.Attributes.Append(atrib);
                    node.AppendChild(item);
                }
                xdoc.Save(arquivo);
                xdoc = null;
            }
            catch (Exception e)
            {
                throw new System.ApplicationException("Problemas na gravação do arquivo language.", e);
            }

        }
    }

    /// <summary>
    /// Common load and save contract that lets ML switch between the binary and XML formats through
    /// PegaHandler.
    /// </summary>
    public interface IHandlerML
    {
        StringDictionary Carrega(string arquivo);
        void Salva(string arquivo, StringDictionary dicionario);
    }

}
