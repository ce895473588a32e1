/*
 * Turns the web services of an assembly into two HTML fragments: a tab list and the documentation
 * body. Both come from the same Services enumeration, so each tab's "svc_" link finds a section
 * with that id, in the same order. For each service, GenerateV2Documentation writes its heading,
 * description and address, then AppendMethod writes every web method's signature and input table,
 * and AppendResult adds a table of the described result members. Names and types pass through Enc,
 * while descriptions taken from attributes go into the HTML without encoding, so they can carry
 * markup. Nothing is cached, and each call reflects over the assembly again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text;
using System.Web;
using System.Web.Services;

using EvbeDex.Common.Attributes;

namespace EvbeDex.Web.Utility
{
    /// <summary>
    /// Builds the web services documentation page from the services in an assembly: every
    /// public WebService class with a WebService attribute, its web methods, their inputs
    /// (described by WebMethodInput) and the members of the results (WebServiceDescription).
    /// WebServiceNoDocument leaves a service or method out.
    /// </summary>
    public static class WebServiceDocumentation
    {
        private static IEnumerable<Type> Services(Assembly assembly)
        {
            Type[] types;
            try
            {
                types = assembly.GetTypes();
            }
            catch (ReflectionTypeLoadException e)
            {
                // Types whose dependencies cannot be loaded are left out; the others are documented.
                types = e.Types.Where(t => t != null).ToArray();
            }
            // Looks for WebServiceAttribute on the class itself only (inherit false), but honours
            // a no-document mark inherited from a base class. The case-insensitive sort by name
            // fixes the order shared by the tabs and the sections.
            return types
                .Where(t => t.IsPublic && typeof(WebService).IsAssignableFrom(t) && t.IsDefined(typeof(WebServiceAttribute), false) && !t.IsDefined(typeof(WebServiceNoDocumentAttribute), true))
                .OrderBy(t => t.Name, StringComparer.OrdinalIgnoreCase);
        }

        private static IEnumerable<MethodInfo> Methods(Type service)
        {
            // Public instance methods, inherited ones included, that carry WebMethod and are not
            // marked to be left out.
            return service.GetMethods(BindingFlags.Public | BindingFlags.Instance)
                .Where(m => m.IsDefined(typeof(WebMethodAttribute), true) && !m.IsDefined(typeof(WebServiceNoDocumentAttribute), true))
                .OrderBy(m => m.Name, StringComparer.OrdinalIgnoreCase);
        }

        private static string Anchor(Type service)
        {
            // The same string serves as the tab link target and as the section id.
            return "svc_" + service.Name;
        }

        private static string Enc(string text)
        {
            // Null text becomes an empty string.
            return HttpUtility.HtmlEncode(text ?? string.Empty);
        }

        /// <summary>
        /// A readable type name, e.g. "List&lt;String&gt;" or "Int32[]".
        /// </summary>
        private static string TypeName(Type type)
        {
            // Void's own type name would be "Void", so it is written in lower case here.
            if (type == typeof(void))
                return "void";
            if (type.IsGenericType)
                return type.Name.Substring(0, type.Name.IndexOf('`')) + "<" + string.Join(", ", type.GetGenericArguments().Select(TypeName)) + ">";
            // Array names already end in "[]", e.g. "Int32[]".
            return type.Name;
        }

        /// <summary>
        /// One tab link per documented service, pointing at its section of the documentation.
        /// </summary>
        public static string GenerateV2Tabs(Assembly assembly, string baseUrl)
        {
            StringBuilder sb = new StringBuilder("<ul class=\"ServiceTabs\">");
            foreach (Type service in Services(assembly))
                sb.AppendFormat("<li><a href=\"#{0}\">{1}</a></li>", Anchor(service), Enc(service.Name));
            return sb.Append("</ul>").ToString();
        }

        /// <summary>
        /// One section per documented service with its address (baseUrl + name + ".asmx"),
        /// description and methods.
        /// </summary>
        public static string GenerateV2Documentation(Assembly assembly, string baseUrl)
        {
            StringBuilder sb = new StringBuilder();
            foreach (Type service in Services(assembly))
            {
                // Indexing [0] cannot fail, because Services only yields types where the same
                // attribute lookup (inherit false) found one.
                WebServiceAttribute info = (WebServiceAttribute)service.GetCustomAttributes(typeof(WebServiceAttribute), false)[0];
                // Plain concatenation: a baseUrl of "/Services/" and a service named "MailService"
                // give "/Services/MailService.asmx". The baseUrl has to end with its own "/".
                string url = baseUrl + service.Name + ".asmx";
                sb.AppendFormat("<div class=\"Service\" id=\"{0}\"><h2>{1}</h2>", Anchor(service), Enc(service.Name));
                if (!string.IsNullOrEmpty(info.Description))
                    sb.AppendFormat("<p>{0}</p>", info.Description);
                sb.AppendFormat("<p class=\"ServiceUrl\"><a href=\"{0}\">{0}</a></p>", Enc(url));
                foreach (MethodInfo method in Methods(service))
                    AppendMethod(sb, method);
                sb.Append("</div>");
            }
            return sb.ToString();
        }

        private static void AppendMethod(StringBuilder sb, MethodInfo method)
        {
            // Methods only yields methods with this attribute under the same inherited lookup, so
            // there is always an element [0].
            WebMethodAttribute info = (WebMethodAttribute)method.GetCustomAttributes(typeof(WebMethodAttribute), true)[0];
            // Input descriptions are keyed by name without regard to case, so a parameter "userId"
            // finds an input named "UserID". When two inputs share a name, only the first is kept.
            Dictionary<string, string> inputs = method.GetCustomAttributes(typeof(WebMethodInputAttribute), true).Cast<WebMethodInputAttribute>()
                .GroupBy(a => a.Name, StringComparer.OrdinalIgnoreCase).ToDictionary(g => g.Key, g => g.First().Description, StringComparer.OrdinalIgnoreCase);
            ParameterInfo[] parameters = method.GetParameters();

            sb.AppendFormat("<div class=\"Method\"><h3>{0}</h3>", Enc(method.Name));
            sb.AppendFormat("<p class=\"Signature\">{0} {1}({2})</p>", Enc(TypeName(method.ReturnType)), Enc(method.Name),
                Enc(string.Join(", ", parameters.Select(p => TypeName(p.ParameterType) + " " + p.Name))));
            if (!string.IsNullOrEmpty(info.Description))
                sb.AppendFormat("<p>{0}</p>", info.Description);
            if (parameters.Length > 0)
            {
                sb.Append("<table class=\"Inputs\"><tr><th>Input</th><th>Type</th><th>Description</th></tr>");
                foreach (ParameterInfo p in parameters)
                {
                    string description;
                    // When no input names the parameter, description stays null and AppendFormat
                    // writes an empty cell.
                    inputs.TryGetValue(p.Name, out description);
                    sb.AppendFormat("<tr><td>{0}</td><td>{1}</td><td>{2}</td></tr>", Enc(p.Name), Enc(TypeName(p.ParameterType)), description);
                }
                sb.Append("</table>");
            }
            AppendResult(sb, method.ReturnType);
            sb.Append("</div>");
        }

        /// <summary>
        /// The described public fields and properties of a result class.
        /// </summary>
        private static void AppendResult(StringBuilder sb, Type type)
        {
            // An array result is documented by its element type, one level deep: a User[] result
            // lists the members of User.
            if (type.IsArray)
                type = type.GetElementType();
            // These types have no members to describe. Other types, such as a generic List, are
            // not unwrapped and give a table only if their own members carry the description
            // attribute.
            if (type.IsPrimitive || type == typeof(string) || type == typeof(void))
                return;
            List<string> rows = new List<string>();
            foreach (MemberInfo member in type.GetMembers(BindingFlags.Public | BindingFlags.Instance).Where(m => m is FieldInfo || m is PropertyInfo))
            {
                WebServiceDescriptionAttribute description = (WebServiceDescriptionAttribute)Attribute.GetCustomAttribute(member, typeof(WebServiceDescriptionAttribute));
                if (description == null)
                    continue;
                Type memberType = member is FieldInfo ? ((FieldInfo)member).FieldType : ((PropertyInfo)member).PropertyType;
                rows.Add(string.Format("<tr><td>{0}</td><td>{1}</td><td>{2}</td></tr>", Enc(member.Name), Enc(TypeName(memberType)), description.Description));
            }
            // The table is written only when at least one member is described.
            if (rows.Count > 0)
                sb.AppendFormat("<table class=\"Outputs\"><tr><th>Output</th><th>Type</th><th>Description</th></tr>{0}</table>", string.Join("", rows));
        }
    }
}
