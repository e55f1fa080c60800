/*
 * Tests the library's self-contained helpers: zip extraction to memory, XML serialization,
 * construction from type names, lenient parsing, string and sequence extensions, password
 * generation, certificate-error policy and exception serialization. Person, declared here, is the
 * sample type the presenter tests share. Tests that touch process-wide state restore or isolate
 * it. The CSV case resets the thread culture in a finally block, and the password case runs in its
 * own application domain and hands its result back through domain data.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Security;
using System.Runtime.Serialization.Formatters.Binary;
using Fendelor.Converters;
using Fendelor.Enums;
using Fendelor.Exceptions;
using Fendelor.Extensions;
using Fendelor.IO;
using Fendelor.Net;
using Fendelor.Parsing;
using Fendelor.Reflection;
using Fendelor.Security;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;

namespace Fendelor.Tests
{
    /// <summary>
    /// The public parameterless constructor serves XML deserialization and the Adult subclass; the
    /// (name, age) constructor serves TypeManager.
    /// </summary>
    public class Person
    {
        public Person() { }
        public Person(string name, int age) { Name = name; Age = age; }
        public string Name { get; set; }
        public int Age { get; set; }
        public string City { get; set; }
    }

    public class UtilityTests
    {
        [Fact]
        public void ZipEntriesUnzipToMemory()
        {
            string path = Path.GetTempFileName();
            using (ZipOutputStream zip = new ZipOutputStream(File.Create(path)))
            {
                zip.PutNextEntry(new ZipEntry("dir/a.txt"));
                byte[] data = System.Text.Encoding.ASCII.GetBytes("hello");
                zip.Write(data, 0, data.Length);
            }
            // Entry names keep their folder part, and each file's bytes are read fully into
            // memory.
            Collection<UnZippedFile> files = FileManager.UnzipFileToMemory(path);
            Assert.Equal("dir/a.txt", files.Single().FileName);
            Assert.Equal("hello", System.Text.Encoding.ASCII.GetString(files[0].FileBytes));
            Assert.True(FileManager.DeleteFile(path));
            Assert.False(File.Exists(path));

            // A writer that cannot seek leaves the sizes in a data descriptor after each entry.
            UnseekableStream stream = new UnseekableStream();
            using (ZipOutputStream zip = new ZipOutputStream(stream))
            {
                foreach (string name in new[] { "a.txt", "b.txt" })
                {
                    zip.PutNextEntry(new ZipEntry(name));
                    byte[] data = System.Text.Encoding.ASCII.GetBytes(name + " text");
                    zip.Write(data, 0, data.Length);
                }
            }
            // Disposing ZipOutputStream closes the stream it wraps, and MemoryStream.ToArray still
            // works after closing.
            byte[] archive = stream.ToArray();
            Assert.Equal(new[] { "a.txt text", "b.txt text" },
                FileManager.UnzipFileToMemory(new MemoryStream(archive)).Select(f => System.Text.Encoding.ASCII.GetString(f.FileBytes)));
            // An archive that breaks off in its second entry gives no files, not the first alone.
            int second = System.Text.Encoding.ASCII.GetString(archive).IndexOf("b.txt");
            Assert.Empty(FileManager.UnzipFileToMemory(new MemoryStream(archive, 0, second + 8)));
        }

        private class UnseekableStream : MemoryStream
        {
            /// <summary>
            /// Only CanSeek changes, so the zip writer cannot go back to patch entry sizes, while
            /// ToArray still gives the written bytes.
            /// </summary>
            public override bool CanSeek { get { return false; } }
        }

        [Fact]
        public void XmlSerializationRoundTripsAndSwallowsErrors()
        {
            string xml = XmlSerialization.SerializeToXml(new Person("Ann", 31));
            Assert.Contains("<Name>Ann</Name>", xml);
            Person back = (Person)XmlSerialization.DeserializeFromXml(xml, typeof(Person));
            Assert.Equal(31, back.Age);
            // Malformed XML yields null instead of an exception.
            Assert.Null(XmlSerialization.DeserializeFromXml("<broken", typeof(Person)));
        }

        [Fact]
        public void TypeManagerCreatesFromTypeNamesAndArguments()
        {
            // The extra arguments select the (string, int) constructor; with none, the
            // parameterless one is used.
            Person person = (Person)TypeManager.CreateInstance(typeof(Person).AssemblyQualifiedName, "Bo", 4);
            Assert.Equal("Bo", person.Name);
            Assert.IsType<Person>(TypeManager.CreateInstance(typeof(Person).AssemblyQualifiedName));
        }

        [Fact]
        public void TypeParserFallsBackToDefaults()
        {
            Guid guid = Guid.NewGuid();
            Assert.Equal(guid, TypeParser.ParseGuid(guid.ToString(), Guid.Empty));
            Assert.Equal(Guid.Empty, TypeParser.ParseGuid("nope", Guid.Empty));
            Assert.Equal(12, TypeParser.ParseInt("12", 0));
            // DBNull counts as unparseable and gives the default.
            Assert.Equal(5, TypeParser.ParseInt(DBNull.Value, 5));
            Assert.Equal(9L, TypeParser.ParseLong("x", 9L));
            Assert.True(TypeParser.ParseBool("true", false));
            Assert.Equal("d", TypeParser.CheckNullString(null, "d"));
        }

        [Fact]
        public void StringAndSequenceExtensions()
        {
            Assert.Equal("a, b", new[] { "a", "b" }.Join(", "));
            Assert.Equal(new[] { 1, 2 }, new[] { "1", "2" }.ToIntArray());
            // With formats like string.Format, and ToString on a list joins its items with the
            // given separator.
            Assert.Equal("x=1", "x={0}".With(1));
            Assert.Equal("1|2", new List<int> { 1, 2 }.ToString("|"));
            // The third argument turns on case-insensitive matching against the member Monday.
            Assert.True(EnumExtender.IsDefined(typeof(DayOfWeek), "monday", true));
            Assert.False(EnumExtender.IsDefined(typeof(DayOfWeek), "monday", false));
            // Lower-cased so the check does not depend on the case of the hex digits; the result
            // carries a 0x prefix.
            Assert.Equal("0x0aff", ByteConverter.ToHex(new byte[] { 0x0a, 0xff }).ToLower());

            // Groups by the named property: ages 3, 3, 4 give a first group with key 3 holding two
            // people.
            IQueryable groups = new[] { new Person("a", 3), new Person("b", 3), new Person("c", 4) }.AsQueryable().GroupByMany("Age");
            GroupResult[] results = groups.Cast<GroupResult>().ToArray();
            Assert.Equal(3, results[0].Key);
            Assert.Equal(2, results[0].Count);

            System.Globalization.CultureInfo culture = System.Threading.Thread.CurrentThread.CurrentCulture;
            // The culture is switched for this thread only and restored in finally, so later tests
            // on the thread see the old one.
            System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
            try
            {
                // A decimal comma does not split a number into two columns.
                Assert.Equal("\"a\",1.5" + Environment.NewLine, new[] { new { Name = "a", Price = 1.5 } }.AsCsv());
            }
            finally
            {
                System.Threading.Thread.CurrentThread.CurrentCulture = culture;
            }
        }

        /// <summary>
        /// Static so DoCallBack can run it in the other domain without an instance; the result
        /// travels back as domain data under "password".
        /// </summary>
        static void GeneratePassword()
        {
            AppDomain.CurrentDomain.SetData("password", PasswordGenerator.Generate(12, 2));
        }

        [Fact]
        public void PasswordsHaveTheAskedShape()
        {
            // Under Mono, System.Web's Membership takes over the domain's config system, so it runs
            // in a domain of its own.
            AppDomain domain = AppDomain.CreateDomain("password", null, AppDomain.CurrentDomain.SetupInformation);
            domain.DoCallBack(GeneratePassword);
            // The value is read before Unload, since the domain's data goes away with the domain.
            string password = (string)domain.GetData("password");
            AppDomain.Unload(domain);
            Assert.Equal(12, password.Length);
            // Twelve characters with at least two that are neither letters nor digits, matching
            // the arguments 12 and 2.
            Assert.True(password.Count(c => !char.IsLetterOrDigit(c)) >= 2);
        }

        [Fact]
        public void CertificateErrorsAreIgnoredOnlyForListedPaths()
        {
            // Installs the policy's callback on ServicePointManager, which the test then calls
            // directly with each request as sender and a null certificate and chain.
            CertificatePolicy.SetCertificatePolicy();
            RemoteCertificateValidationCallback check = ServicePointManager.ServerCertificateValidationCallback;
            WebRequest request = WebRequest.Create("https://localhost/service/a");
            WebRequest other = WebRequest.Create("https://localhost/service/b");

            // Before any path is listed, a chain error is refused.
            Assert.False(check(request, null, null, SslPolicyErrors.RemoteCertificateChainErrors));
            CertificatePolicy.AddIgnoreCertificateErrorPath("https://localhost/service/a");
            Assert.True(check(request, null, null, SslPolicyErrors.RemoteCertificateChainErrors));
            // The same path on another host is still checked.
            Assert.False(check(WebRequest.Create("https://example.org/service/a"), null, null, SslPolicyErrors.RemoteCertificateChainErrors));

            // A name-error path forgives only a name mismatch; a chain error on that same request
            // is still refused.
            CertificatePolicy.AddIgnoreCertificateNameErrorPath("https://localhost/service/b");
            Assert.True(check(other, null, null, SslPolicyErrors.RemoteCertificateNameMismatch));
            Assert.False(check(other, null, null, SslPolicyErrors.RemoteCertificateChainErrors));
        }

        [Fact]
        public void IncompatibleVersionKeepsBothVersionsWhenSerialised()
        {
            BinaryFormatter formatter = new BinaryFormatter();
            MemoryStream stream = new MemoryStream();
            // The constructor takes the expected version first, then the actual one, and both must
            // survive the binary round trip.
            formatter.Serialize(stream, new IncompatibleVersionException("2.0", "1.0"));
            stream.Position = 0;
            IncompatibleVersionException back = (IncompatibleVersionException)formatter.Deserialize(stream);
            Assert.Equal("2.0", back.ExpectedVersion);
            Assert.Equal("1.0", back.ActualVersion);
        }
    }
}
