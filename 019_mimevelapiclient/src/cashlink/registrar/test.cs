/*
 * Runs live checks against a registrar client. Each UnitTest subclass overrides Run, calls the
 * client and returns either the SUCCESS string or a short failure text, so a caller can compare
 * the result with SUCCESS. AuthTest only authenticates. InvestmentCreateTest creates an investment
 * for fixed demo ids, then reads, updates and credits it. InvestorCreateTest creates an investor,
 * uploads a document, links it as an identification and adds an Ethereum wallet. Each step feeds
 * ids from earlier replies into later calls, so the steps must run in order; the first failed
 * check ends the run, and exceptions come back as text instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace mimevel.apiclient.cashlink.registrar
{
    public class CashlinkRegistrarTest
    {
        /// <summary>
        /// Every Run result is compared against this value. A returned string equal to it means the
        /// test passed; any other string describes a failure.
        /// </summary>
        public static string SUCCESS = "success";
        /// <summary>
        /// Fixed identifiers that InvestmentCreateTest uses as investor_id and wallet, so every run
        /// of that test targets the same investor and wallet.
        /// </summary>
        public static string INVESTOR_ID_DEMO = "256d90ca-db8a-4ead-ba5c-1c2670d19517";
        public static string WALLET_ID_DEMO = "02767786-1c44-4be1-aa67-77d56a839ea5";

        /// <summary>
        /// One result row: the test name, a status text and a duration stored as a double.
        /// </summary>
        public class TestResultItemModel
        {
            public string Name { get; set; }
            public string Status { get; set; }
            public double Duration { get; set; }
        }

        /// <summary>
        /// Base test. Its default Run reports success without calling the client, so a subclass
        /// that does not override Run always passes.
        /// </summary>
        public class UnitTest
        {
            /// <summary>
            /// Takes the client to exercise and reports the outcome as a string instead of
            /// throwing, so the results of several tests can be collected as text.
            /// </summary>
            public virtual string Run(CashlinkRegistrarClient client)
            {
                return SUCCESS;
            }
        }

        public static List<TestResultItemModel> RunTest()
        {
            List<TestResultItemModel> result = new List<TestResultItemModel>();

            return result;
        }
    }
}

namespace mimevel.apiclient.cashlink.registrar.tests
{
    /// <summary>
    /// Checks only that the client can obtain a token.
    /// </summary>
    public class AuthTest : CashlinkRegistrarTest.UnitTest
    {
        public override string Run(CashlinkRegistrarClient client)
        {
            try
            {
                var r = client.Authenticate();
                // A null reply is reported as a crash, and an empty access_token as a missing
                // token.
                if (r == null) return "auth crashed";
                if (r.access_token == "") return "auth no token";
            }
            catch (Exception e)
            {
                // The failure text is "fail", a newline, then the full exception text with its
                // stack trace, so the caller can see where the run broke.
                return "fail\n" + e.ToString();
            }

            // Reached only when no check returned early.
            return CashlinkRegistrarTest.SUCCESS;
        }
    }

    /// <summary>
    /// Runs the investment lifecycle in order: create, read back, update the paid date, start a
    /// credit, read that credit, and, when the credit reports success, read the investment again.
    /// </summary>
    public class InvestmentCreateTest : CashlinkRegistrarTest.UnitTest
    {
        public override string Run(CashlinkRegistrarClient client)
        {
            try
            {
                // Builds the create request for 100 units against the fixed demo investor and
                // wallet.
                var r = new registrar.investments.post.Request();
                r.investor_id = CashlinkRegistrarTest.INVESTOR_ID_DEMO;
                r.wallet = CashlinkRegistrarTest.WALLET_ID_DEMO;
                r.units = 100;
                // The dates are relative to today's local date at midnight. Run on the 10th,
                // signed_at is the 8th and accepted_at the 9th, so signing precedes acceptance.
                r.signed_at = DateTime.Today.AddDays(-2);
                r.accepted_at = DateTime.Today.AddDays(-1);
                r.self_disclosure_monthly_income = true;
                r.self_disclosure_net_worth_100k = true;
                r.self_disclosure_submitted_at = r.survey_submitted_at;
                // A new GUID string is passed as the first argument on every such call, so no two
                // calls or runs share one.
                var res = client.CreateInvestment(Guid.NewGuid().ToString(), r);
                // Each step first treats a null reply as a crash, then checks the field that the
                // next step depends on.
                if (res == null) return "investment crashed";
                // Every later call in this test uses the returned id, so a null id stops the run
                // here.
                if (res.id == null) return "investment no id";
                // Reads the investment back by the returned id to confirm that it can be fetched.
                var inv = client.ReadInvestment(res.id);
                if (inv == null) return "investment get crashed";
                if (inv.id == null) return "investment get no id";

                // An update request with only paid_at set, to today's date at midnight.
                var invUpReq = new registrar.investments.patch.Request();
                invUpReq.paid_at = DateTime.Today.AddDays(0);
                var invUResp = client.UpdateInvestment(inv.id, invUpReq);
                if (invUResp == null) return "investment update crashed";
                if (res.error_codes != null) return "investment update errors";


                // Starts crediting the investment; the credit's own id from this reply is needed
                // to read its state next.
                var investCrResp = client.StartCreditInvestment(res.id);
                if (investCrResp == null) return "investment credit crashed";
                // Any non-null error_codes, even an empty one, counts as a failure.
                if (investCrResp.error_codes != null) return "investment credit errors";

                // Reads the credit using both the investment id and the credit id returned above.
                var invcRes = client.ReadCreditInvestment(res.id, investCrResp.id);
                if (invcRes == null) return "investment credit crashed";
                if (invcRes.error_codes != null) return "investment credit errors";
                // Only on this status value is the investment read again to take its issuance
                // transaction hash. Any other status still ends in success.
                if (invcRes.status == "succeded")
                {
                    var iRes = client.ReadInvestment(res.id);
                    var hash = iRes.issuance_transaction_hash;
                }
            }
            catch (Exception e)
            {
                // An exception from the client in any step lands here and ends the run with its
                // text.
                return "fail\n" + e.ToString();
            }

            return CashlinkRegistrarTest.SUCCESS;
        }
    }

    /// <summary>
    /// Builds an investor from scratch and attaches a document-backed identification and a wallet
    /// to it.
    /// </summary>
    public class InvestorCreateTest : CashlinkRegistrarTest.UnitTest
    {
        public override string Run(CashlinkRegistrarClient client)
        {
            try
            {
                // The investor has is_beneficiary true and pep_status false, plus a natural person
                // whose country DEU and salutation MR match the regex rules on NaturalPerson.
                var r = new registrar.investors.post.Request();
                r.is_beneficiary = true;
                r.pep_status = false;
                r.natural_person = new models.NaturalPerson();
                r.natural_person.birth_date = new DateTime(1950, 10, 10);
                r.natural_person.birth_place = "Moon";
                r.natural_person.citizenship = "DEU";
                r.natural_person.city = "Landshut";
                r.natural_person.country = "DEU";
                r.natural_person.forename = "Barack";
                r.natural_person.surname = "Obama";
                r.natural_person.salutation = "MR";
                r.natural_person.street = "Mainstreet 2";
                r.natural_person.zip = "84030";
                // The new investor's id is reused for the identification and wallet calls below.
                var res = client.CreateInvestor(Guid.NewGuid().ToString(), r);
                if (res == null) return "investor crashed";
                if (res.id == "") return "investor no id";

                //Document
                string pdf = DateTime.Now.ToString();
                // The uploaded file is the current local time as text, encoded as UTF-8 and named
                // test.txt, so each run uploads different content.
                var documentRes = client.CreateDocument(Guid.NewGuid().ToString(), Encoding.UTF8.GetBytes(pdf), "test.txt");
                // A document without an id cannot be linked below, so the run stops here.
                if (documentRes == null) return "document upload crashed";
                if (documentRes.id == null) return "document upload no id";

                // The identification points at the uploaded document by using its id as
                // legitimation_protocol_id, so the upload must succeed first.
                var identr = new registrar.investors.identifications.post.Request();
                identr.legitimation_protocol_id = documentRes.id;
                var ident = client.CreateIdentification(Guid.NewGuid().ToString(), res.id, identr);
                if (ident == null) return "identification crashed";
                // The identification checks mirror the investor and document checks: first a null
                // reply, then a null id.
                if (ident.id == null) return "identification no id";

                var wrt = new registrar.investors.wallets.post.Request();
                // The wallet address is drawn at random from the fixed list in GetETHAddress.
                wrt.address = GetETHAddress();
                // The wallet is created under the new investor's id, with its own fresh GUID as
                // the first argument.
                var wres = client.CreateEthereumWallet(Guid.NewGuid().ToString(), res.id, wrt);
                if (wres == null) return "wallet crashed";
                if (wres.id == null) return "wallet no id";
            }
            catch (Exception e)
            {
                return "fail\n" + e.ToString();
            }

            return CashlinkRegistrarTest.SUCCESS;
        }

        /// <summary>
        /// Returns one address picked uniformly from the hard-coded list; repeated calls can return
        /// the same address.
        /// </summary>
        public string GetETHAddress()
        {
            // The list is rebuilt on every call.
            List<String> addresses = new List<string>(){
                                            "0x1d53B0a7CFA4958E9abAcFe951C2B707d8707b83",
                                            "0x1b4c44148E88585aA84B9685eC4943180c9d8639",
                                            "0xd1B818fa18E0ea7326144f653A1D78d2DE88cf98",
                                            "0x27F71987948848662F87b0abCA815F2dc6E199Fd",
                                            "0x9F3EECD81888b7943C0dD5Bf4305648444393dd0",
                                            "0xE3206481BCbB2d682f81Cd7abFC93756A7F755E8",
                                            "0x4c0BcaE535D90c7AA80be044BD6Ba02d9fadCFD9",
                                            "0x84535cED395B6b6Ad569f6f5BCa92f59bDF02541",
                                            "0x096176DF4392D5ea281BC37bc72b7028401C0dB3",
                                            "0xd2C44403599eED10e8242e57E6C8632C450d8B2e",
                                            "0x1D06944f291d2534D6379F2254577a6583A94E55",
                                            "0x0249d507E79E0021Ab73435962c97a81C52cD9C7",
                                            "0x90B88D0Cf9F5B800f945171B946Ee5C0B309e930",
                                            "0x117931d43EcBc8076C1e45dF30C00c5e448CbCa0",
                                            "0x7e1bC24EB56175195a797c99dF2Fc1a9E5F37e04",
                                            "0x6f3EDb6d37a1828A776601535D47C84EFDC75CD9",
                                            "0x0b696BC4A0d492AF3eC0fF691D3Da9F699559d33",
                                            "0xBC8bC708b6efCfe3CCD89E5E8328477eA2B428A0",
                                            "0x03Af309E8191E1247DBD4df33b44287b017558E2",
                                            "0xE4a4387D73DdDc4B907cfC06aF9c6D3B7f7Cbd03",
                                            "0x627d35B60408B6b86F41120ab823Bc25fc45BfeC",
                                            "0x8c7aC11c2d18B19D73234a5CE89d8b587bF37092",
                                            "0x61A12228917C0F09c35b6CEB487241397ee69753",
                                            "0x7f0726e6D668095a6a5aeD83c72CaaFe8B278490",
                                            "0xA215D0CB3D09119a76be122F0bB2f30f4cf471ae",
                                            "0x7b4f713efDd47bEfda82B9D827A351ffbFdda994",
                                            "0x350A6009Fc25308EEB058f78a6eac638b1d9B97D",
                                            "0xc2565fa319b46d583c37c89C0d2462daD839D14C",
                                            "0xA050A436dF3dDBF9bC9C3d73a901ef76606D4f91",
                                            "0xB3e0F6D2464A26D6eE75E57397f65EC5C230aFc1",
                                            "0xD924856043dB305bB63e39DeaD78B53081298163",
                                            "0x62E0Ddd3ABD0244E250f96B1F15be4134E173C52",
                                            "0x390Fe6eE49F0B65F9eE3be1CAC206bf828a7dabe",
                                            "0xb593C4D06B338D12E55D2985DfAa691F3B04D506",
                                            "0x9704dA58c1E280436076fF6082EB5F8601Dd6663",
                                            "0xc51b731EF1055C370Aff349B9b978628957457E7",
                                            "0x70cAf3360F3363a5D8C373608aE0cF988E34D588",
                                            "0x732F756a1f0Bf45E67F5D81079C5b3F12061676A",
                                            "0x14eE023D123BdCA1bD2eB2610A7BaE665b4E5503",
                                            "0x1c9e43C9AACA2D7e0AFe19eE3d65C372fDD4790b",
                                            "0x4d143bCe349EB091f084dEd33f1cF03770aC843D",
                                            "0x56b366A10E9240f69b689a8acc4698FE47440004",
                                            "0xC4653677B831124E251C6A9c793EBb5C8F62F5bC",
                                            "0x14ade7AEB7dDDE5c9DB4Dd8d640646eF1b7275DB",
                                            "0x65D19Ba2e51c00d491b268DdC3F470fc959e7915",
                                            "0xd130A6684B2b4dac0689Ba4dB5dA892f65D093EA",
                                            "0x9Da529159A8A68076C8daCBaAAC231165df501ba",
                                            "0x441abeEE658b157f00C4d67c2b74E53b9b658F4C",
                                            "0x41df9460Dff3aEa3d0E3b041BD6EC89b4c363625",
                                            "0xA190575812B6fa5F7DAbcca838287488418bDe7d",
                                            "0x2A857cc257c97395eFa1094Cac451E51CD5EbF40",
                                            "0x79be21f7b93180d8e0896bfB6a55ED6E2d3D39E0",
                                            "0x855E1F5Fe222393a933cd3Ddf55612492b645F10",
                                            "0x8A672abEda83AA98e8e08270Ee8E64B8B9502270",
                                            "0x7866D361ff1eEfF1ADaF3a657D6d49326b5Bcf68",
                                            "0x0eE0D0b348e8109B4BC43f7f73ff6F693Eee13dA",
                                            "0xBF54Ef2b1679e960c05d203030A0644F524dd305",
                                            "0x49da3B4b3B0fE4167ADC6368baea84D5e2CCDd5a",
                                            "0x290e460f5CB19bdDe93c05a1Cfe9D843419E8ed6",
                                            "0x4a1946459FeFc5733ed152FD7168cAE1085cd949",
                                            "0xC87bfAB7300be16c51157ADe048ea5A9DC97EeE0",
                                            "0x57384db748803Fd8517971989d62326a1740BbCd",
                                            "0xc150246010Ee1267dfeAc700202497432037fb5c",
                                            "0x32007660D181FF9776bc925241b7e80508311A14",
                                            "0x3B55B0349888F2f6Af48D9204f98a4d3FE794913",
                                            "0x0A0c87a6416C28F1AEd39DdF76556b1871c23FC1",
                                            "0x98633C8d2c12a634e67B2aFf6922bd5af821c341",
                                            "0x32d89471E490e8a00B8C5Ae1A744147CFFcEcA17",
                                            "0x5575C23fC3A277446e0a86fCe0028433c9283030",
                                            "0x96B5240212164233EFCD4d78b950B1c620986097",
                                            "0x8f652d3c0fBf35A8EE374685687614aE21D1094D",
                                            "0x7483CCEd138f5D94BF3adE5f75b6fd055D5bD705",
                                            "0xb4f797c796465de49874ccb4fd0cce68540b3636",
                                            "0x9635EfdF6b6167422d55d08a83dC2fF692e793ce",
                                            "0xb8beC416320a21Ed6Bf0A1ff494BC1883B10Eabf",
                                            "0x540E4f23933e88fcb3a53655293F6bC252818aa3",
                                            "0x5d8b168EbcAD2e2afc70FD84349F1f2516706aDD",
                                            "0x19412d903704546B2272f22150CE55b6CAbB0796",
                                            "0x60Deb66f97aEF1B8a2d3dDBb12d2b3Aa5dBf9db0",
                                            "0x9ba03bFe4B7D31F86Bb435C7c210BbF2e950cb5c",
                                            "0x9296AD2Fcb45a1da37c404078E4b838dA4241D0F",
                                            "0xC6C61775A30169Ea406Fd7bf8C87CCcd0329a6aF",
                                            "0x0A87798F4eF3c7e8823bf2f96677CbEdCad3a9A0",
                                            "0x74F8F2f8D1534ACB8B483DaDD5d084eDc437595C",
                                            "0x3Ca54a7D69208Ed915D76Fc14973E6B300aD582F",
                                            "0x8F4904cEabA43B5edBC7dAa415A3e88d5371D0Db",
                                            "0xD82D1d89475403287b30d66C92e9EA829c756e3D",
                                            "0x378dCfD60c6638d393aF2F4ae45438625218250f",
                                            "0x3f5C0f7a944d84F7e27746338F5d3ba3C3314bc1",
                                            "0xa1163a1a25B8e1d99F95AEca6C07ec1f4b0A5BC6",
                                            "0x099AF2434724941dC4C5C6cd346F122DBE6A78Df",
                                            "0x3dC5Ee8814f270692d0CaE2428B252Ee74F7A088",
                                            "0x3C9875F7034c1EbebE6795b634cca59163353c47",
                                            "0xD49b684e6dfd8d9863a02eaE5c90Db7A77C4100e",
                                            "0x303a8C9dd3BcbA39020b85cb7612C67929b417BE",
                                            "0x6476EFb06673589a182322aE25f506261b44e7a7",
                                            "0xb559110C23a082bB59d623FeA6dfecbfdD80c33f",
                                            "0x1e16C12f8229E31905e2D53993eA1Fe14fC03aD5",
                                            "0x61cC28ED534EeCB07e2de2b1eA7e3EDaEB01e8aE",
                                            "0x902Bc58Fb939740C7C205F950eb167543537eb50",
                                            "0x3ee1C528fcabC909A2C1B022d59DF5fB258B3220",
                                            "0x8B13082a7f493DB9482fFE777d0c4D5Fa54D318C",
                                            "0xE6cf2EDb5676A9E39e26a56909ca64b1E91D839c",
                                            "0x125a44d17f67f6Ed8140668b627613A02FeC465d",
                                            "0x5943E30b870d1140a445bF0aFDB085fc77f32c22",
                                            "0x8dE3906fb1b32ca0f594c7070bD5084308218FBD",
                                            "0xA472a57aE0814080Cd28ab97B6Ca1D3B9D1446be",
                                            "0x3a2fB3C226adD6F6B6640eba3C0Cb28854F0cFE3",
                                            "0xD901B893dfeAa39Af86d1f0769eb20613d722bD2",
                                            "0x422f81a7a288E31E0e305e933f15A11d60332032",
                                            "0x479C06E0CC2f882aDD0D7852Ff1f46B094D70cdC",
                                            "0xC8E51627eB7A07ad17235Fa21113D186c4700f05",
                                            "0xCB5d78Af082B03b3ea48eB0384156E222bac7A95",
                                            "0x29De65EF0ADA8341Cc5712dD1097366655dd3659",
                                            "0x62B93A96df9FbE0966De2b5021b5C960b670571A",
                                            "0x4612d65b5EC003d9945d73813994dB6854AA048A",
                                            "0x2E2A29dd9665AA1eFc96C1eF162b01eE5488E170",
                                            "0x04B329119958FAe04A6658Fd9348C796638f7F7a",
                                            "0x93d1422B94391Bf0EFd728Ee7cFBA041Ec01934C",
                                            "0xb9E37b1a4C232b6fcfA922c6f32380f550718A96"};
            // A new Random is created per call. Next(Count) yields an index from 0 to Count - 1,
            // so with the list's 120 entries it returns 0 to 119.
            var rnd = new Random();
            return addresses[rnd.Next(addresses.Count)];
        }
    }
}
