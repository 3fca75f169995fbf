using NUnit.Framework;

namespace secMng.Tests
{
    public class ServiceParamsTests
    {
        [Test]
        public void ReloadParamsReadsNamAndIni()
        {
            Assert.IsTrue(secMngService.clsGlobal.reloadParams());
            Assert.AreEqual("AccessControl", secMngService.clsGlobal.targetAppName);
        }
    }
}
