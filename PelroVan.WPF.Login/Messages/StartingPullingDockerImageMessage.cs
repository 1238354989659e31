/*
 * Empty record used purely as a signal; all instances compare equal.
 */
namespace PelroVan.WPF.Login.Messages;
public record StartingPullingDockerImageMessage();
