/*
 * Runs PCTA through PctaRun against a registry laid out for each test. Lay creates keys with
 * values, and LayGcad lays a CAD folder under a label that Started reports once it is launched.
 * Run passes the target folder and the CAD kind, optionally a PATH folder or a non-administrator
 * user, and returns PCTA's console output. Value reads a registry value back, or null if it is
 * absent.
 */
using System.IO;
using Xunit;

namespace Encap4Pcta.Tests
{
    /// <summary>What PCTA does through Encap4Pcta.dll, then the rules it rests on.</summary>
    public class PctaJobTests
    {
        /// <summary>
        /// A per-user hive under a user SID, the machine hive, and the plug-in's subkey below each
        /// language key.
        /// </summary>
        private const string User = @"Users\S-1-5-21-1000\Software\Gstarsoft";
        private const string Machine = @"LocalMachine\Software\Gstarsoft";
        private const string Dwg2Ugm = @"zh-CN\Applications\Dwg2Ugm";

        [Fact]
        public void RegistersThePlugInWithEveryInstalledVersion()
        {
            using (PctaRun pcta = new PctaRun())
            {
                // Two installed versions of two products; both are registered, so the count is 2.
                pcta.Lay($@"{User}\GstarCAD\R24\zh-CN", ("Location", pcta.Dir + "/GstarCAD 2024"));
                pcta.Lay($@"{User}\GstarArch\R23\zh-CN", ("Location", pcta.Dir + "/GstarArch 2023"));

                string output = pcta.Run(pcta.Target, "GstarCAD");

                Assert.Contains("DetectAllGstarVersionAndWriteRegedit: 2\n", output);
                // The key path is printed in lower case.
                Assert.Contains(@"HKEY_USERS\s-1-5-21-1000\software\gstarsoft\gstarcad\r24\zh-cn", output);
                // R24 gets the 2024 build and the R23 version of the second product gets the
                // 2022_3 build; ParJson points to Dwg2UgmPar.json in the target folder.
                Assert.Equal(pcta.Target + @"\Dwg2UgmDll_Gstar2024\Dwg2Ugm.dll", pcta.Value($@"{User}\GstarCAD\R24\{Dwg2Ugm}", "LOADER"));
                Assert.Equal("1", pcta.Value($@"{User}\GstarCAD\R24\{Dwg2Ugm}", "MANAGED"));
                Assert.Equal(pcta.Target + @"\Dwg2UgmPar.json", pcta.Value($@"{User}\GstarCAD\R24\{Dwg2Ugm}", "ParJson"));
                Assert.Equal(pcta.Target + @"\Dwg2UgmDll_Gstar2022_3\Dwg2Ugm.dll", pcta.Value($@"{User}\GstarArch\R23\{Dwg2Ugm}", "LOADER"));
            }
        }

        [Fact]
        public void StartsTheNewestInstalledGstarCadAndWaitsForIt()
        {
            using (PctaRun pcta = new PctaRun())
            {
                // R22 and R24 are both launchable; only R24, the newest, may be started.
                pcta.Lay($@"{User}\GstarCAD\R22\zh-CN", ("Location", pcta.LayGcad(pcta.Dir + "/GstarCAD 2022", "R22")));
                pcta.Lay($@"{User}\GstarCAD\R24\zh-CN", ("Location", pcta.LayGcad(pcta.Dir + "/GstarCAD 2024", "R24")));

                string output = pcta.Run(pcta.Target, "GstarCAD");

                Assert.Contains("InvokeExe: True", output);
                Assert.Equal("R24", pcta.Started);
            }
        }

        [Fact]
        public void FindsTheRegisteredParJsonPath()
        {
            using (PctaRun pcta = new PctaRun())
            {
                // A single version of the second product is enough for the ParJson path to be
                // found and printed.
                pcta.Lay($@"{User}\GstarArch\R22\zh-CN", ("Location", pcta.Dir + "/GstarArch 2022"));

                string output = pcta.Run(pcta.Target, "GstarArch");

                Assert.Contains($"GetParJsonFilePath: {pcta.Target}\\Dwg2UgmPar.json\n", output);
            }
        }

        [Fact]
        public void LoaderSuffixIsChosenPerVersion_OlderVersionsAreLeftAlone()
        {
            using (PctaRun pcta = new PctaRun())
            {
                foreach (string version in new[] { "R21", "R22", "R23", "R24", "R25" })
                {
                    pcta.Lay($@"{User}\GstarCAD\{version}\zh-CN", ("Location", pcta.Dir + "/" + version));
                }

                // One trailing backslash on the target folder is dropped.
                string output = pcta.Run(pcta.Target + "\\", "GstarCAD");

                // R21 is skipped, so four of the five versions are counted.
                Assert.Contains("DetectAllGstarVersionAndWriteRegedit: 4\n", output);
                Assert.Null(pcta.Value($@"{User}\GstarCAD\R21\{Dwg2Ugm}", "LOADER"));
                Assert.Equal(pcta.Target + @"\Dwg2UgmDll_Gstar2022_3\Dwg2Ugm.dll", pcta.Value($@"{User}\GstarCAD\R22\{Dwg2Ugm}", "LOADER"));
                Assert.Equal(pcta.Target + @"\Dwg2UgmDll_Gstar2022_3\Dwg2Ugm.dll", pcta.Value($@"{User}\GstarCAD\R23\{Dwg2Ugm}", "LOADER"));
                Assert.Equal(pcta.Target + @"\Dwg2UgmDll_Gstar2024\Dwg2Ugm.dll", pcta.Value($@"{User}\GstarCAD\R24\{Dwg2Ugm}", "LOADER"));
                // R25 gets only the target folder with a trailing backslash, without a build
                // folder or dll name.
                Assert.Equal(pcta.Target + @"\", pcta.Value($@"{User}\GstarCAD\R25\{Dwg2Ugm}", "LOADER"));
            }
        }

        [Fact]
        public void ExeComesFromTheMachineKeysWhenTheUserKeysNameNoLocation()
        {
            using (PctaRun pcta = new PctaRun())
            {
                // The user key has no Location, so the executable must come from the machine key.
                pcta.Lay($@"{User}\GstarCAD\R24\zh-CN");
                pcta.Lay($@"{Machine}\GstarCAD\R24\zh-CN", ("Location", pcta.LayGcad(pcta.Dir + "/GstarCAD 2024", "machine")));

                string output = pcta.Run(pcta.Target, "GstarCAD");

                Assert.Contains("InvokeExe: True", output);
                Assert.Equal("machine", pcta.Started);
            }
        }

        [Fact]
        public void MissingKeys_NothingIsRegisteredAndTheDefaultExeIsStartedIfItCanBe()
        {
            using (PctaRun pcta = new PctaRun())
            {
                // The "Null" kind finds no keys: nothing is counted, the ParJson path is empty and
                // nothing is started.
                string output = pcta.Run(pcta.Target, "Null");

                Assert.Contains("DetectAllGstarVersionAndWriteRegedit: 0\n", output);
                Assert.Contains("GetParJsonFilePath: \n", output);
                Assert.Contains("InvokeExe: False", output);

                // The default exe name is found on the PATH.
                string bin = pcta.LayGcad(Path.Combine(pcta.Dir, "bin"), "default");
                // The third argument puts the folder on the PATH, where the default executable
                // name is then found and started.
                Assert.Contains("InvokeExe: True", pcta.Run(pcta.Target, "Null", bin));
                Assert.Equal("default", pcta.Started);
            }
        }

        [Fact]
        public void NotAdministrator_NothingIsRegistered()
        {
            using (PctaRun pcta = new PctaRun())
            {
                pcta.Lay($@"{User}\GstarCAD\R24\zh-CN", ("Location", pcta.Dir + "/GstarCAD 2024"));

                // As a non-administrator, nothing is counted and no LOADER value is written.
                string output = pcta.Run(pcta.Target, "GstarCAD", asNobody: true);

                Assert.Contains("DetectAllGstarVersionAndWriteRegedit: 0\n", output);
                Assert.Contains("GetParJsonFilePath: \n", output);
                Assert.Null(pcta.Value($@"{User}\GstarCAD\R24\{Dwg2Ugm}", "LOADER"));
            }
        }
    }
}
